' Provides scroll arguments that carry a picture source, and an editor for a list of key/value
' string pairs that can be shown either as a scrolling grid of cells or as free text. Pairs is the
' model: RefreshCells paints a window of visibleRows rows starting at the scroller position,
' CommitCell writes an edited cell back, PairsToText builds the text view and TextToPairs parses
' it. currentRow is an absolute index into Pairs, while Cells holds only the visible window, so
' every cell lookup subtracts the scroll position. Listeners hear of edits and view switches
' through two delegate fields, each changed by compare-and-swap add and remove methods.
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Threading

Friend NotInheritable Class CellScrollEventArgs
    Inherits System.Windows.Forms.ScrollEventArgs
    Public ReadOnly Source As PictureSource

    Public Sub New(ByVal type As ScrollEventType, ByVal oldValue As Int32, ByVal newValue As Int32, ByVal orientation As ScrollOrientation, ByVal pictureSource As PictureSource)
        MyBase.New(type, oldValue, newValue, orientation)
        Me.Source = pictureSource
    End Sub
End Class

Friend NotInheritable Class PairGridEditor
    Private modeToggledHandler As EventHandler
    Private contentChangedHandler As EventHandler
    ''' <summary>
    ''' The model for both views. Cells and the text editor are only views of it and must be
    ''' synchronised through RefreshCells, CommitCell, PairsToText or TextToPairs.
    ''' </summary>
    Public ReadOnly Pairs As List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' Row-major array of visible cells with columnCount entries per row. The code relies on the
    ''' cell at index i having TabIndex 10 + i.
    ''' </summary>
    Public ReadOnly Cells As TooltipControl()
    Public ReadOnly RowHeight As Integer
    ''' <summary>
    ''' When True, the text editor is attached and the grid cells and row buttons are disabled, and
    ''' when False the grid is shown.
    ''' </summary>
    Public IsGridMode As Boolean
    Private ReadOnly hostControl As Control
    Private ReadOnly origin As Point
    Private ReadOnly visibleRows As Integer
    Private ReadOnly columnCount As Integer
    Private ReadOnly useComboForValue As Boolean
    ''' <summary>
    ''' Holds two buttons per visible row, addressed as row * 2 and row * 2 + 1.
    ''' </summary>
    Private ReadOnly rowButtons As MessageButton()
    Private ReadOnly scroller As ScrollHost
    Private ReadOnly headerLabel As TextLabel
    Private ReadOnly modeButton As MessageButton
    Private ReadOnly textEditor As TextBoxControl
    Private ReadOnly separator As String
    ''' <summary>
    ''' currentRow is an absolute row in Pairs, and currentColumn is 0 for the key or 1 for the
    ''' value.
    ''' </summary>
    Private currentRow As Integer
    Private currentColumn As Integer
    Private textBuilder As StringBuilder

    ''' <summary>
    ''' Lock-free add: it rebuilds the combined delegate and retries if another thread replaced the
    ''' field between the read and the CompareExchange. The three methods below follow the same
    ''' loop.
    ''' </summary>
    Public Sub AddModeToggled(ByVal handler As EventHandler)
        Dim current As EventHandler = modeToggledHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = DirectCast([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(modeToggledHandler, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveModeToggled(ByVal handler As EventHandler)
        Dim current As EventHandler = modeToggledHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = DirectCast([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(modeToggledHandler, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub AddContentChanged(ByVal handler As EventHandler)
        Dim current As EventHandler = contentChangedHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim combined As EventHandler = DirectCast([Delegate].Combine(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(contentChangedHandler, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveContentChanged(ByVal handler As EventHandler)
        Dim current As EventHandler = contentChangedHandler
        Dim previous As EventHandler
        Do
            previous = current
            Dim remaining As EventHandler = DirectCast([Delegate].Remove(previous, handler), EventHandler)
            current = Interlocked.CompareExchange(contentChangedHandler, remaining, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub Dispose()
        If textEditor IsNot Nothing Then
            textEditor.Dispose()
        End If
        scroller.Dispose()
    End Sub

    ''' <summary>
    ''' Replaces the pairs and configures auto-complete for every visible row. suggestions(0) is
    ''' always read, and suggestions(1) is also read in two-column mode, so the array needs that
    ''' many entries. A missing value list leaves the value cells' suggestions as they were.
    ''' Name-style matching is turned on only for the Artist, Album and Composer tags.
    ''' </summary>
    Public Sub LoadTags(ByVal code As MusicBee.Media.TagCode, ByVal suggestions As String()(), ByVal pairValues As KeyValuePair(Of String, String)())
        Pairs.Clear()
        Pairs.AddRange(pairValues)
        scroller.VerticalScrollHeight = Pairs.Count
        Dim isNameField As Boolean = code = MusicBee.Media.TagCode.Artist OrElse code = MusicBee.Media.TagCode.Album OrElse code = MusicBee.Media.TagCode.Composer
        Dim index As Integer = 0
        For row As Integer = 0 To visibleRows - 1
            Dim keyBox As TextBoxControl = DirectCast(Cells(index), TextBoxControl)
            keyBox.SuggestValues = suggestions(0)
            keyBox.SuggestMode = AutoCompleteMode.Suggest
            keyBox.SortNameMatching = isNameField
            index += 1
            If columnCount = 2 Then
                If suggestions(1) IsNot Nothing Then
                    If Not useComboForValue Then
                        Dim valueBox As TextBoxControl = DirectCast(Cells(index), TextBoxControl)
                        valueBox.SuggestValues = suggestions(1)
                        valueBox.SuggestMode = AutoCompleteMode.Suggest
                        valueBox.SortNameMatching = isNameField
                    Else
                        Dim valueCombo As ComboBoxControl = DirectCast(Cells(index), ComboBoxControl)
                        valueCombo.SuggestValues = suggestions(1)
                        valueCombo.SuggestMode = AutoCompleteMode.Suggest
                        valueCombo.RefreshSuggestions()
                    End If
                End If
                index += 1
            End If
        Next
        RefreshCells()
    End Sub

    ''' <summary>
    ''' In text mode this either writes Pairs to the text or reparses the text into Pairs, depending
    ''' on toText. In grid mode it ignores toText and only resyncs the scroll height and cells.
    ''' </summary>
    Public Sub ApplyMode(ByVal toText As Boolean)
        If IsGridMode Then
            If toText Then
                PairsToText()
                Return
            End If
            TextToPairs()
            Return
        End If
        scroller.VerticalScrollHeight = Pairs.Count
        RefreshCells()
    End Sub

    Public Function GetBounds() As Rectangle
        Return scroller.ContentBounds
    End Function

    ''' <summary>
    ''' currentRow must be inside the visible window. Otherwise the computed index falls outside
    ''' Cells.
    ''' </summary>
    Private Function GetCurrentCell() As TooltipControl
        Return Cells((currentRow - scroller.VerticalScrollPosition) * columnCount + currentColumn)
    End Function

    ''' <summary>
    ''' Only handles Tab on the last cell of the last visible row and Shift+Tab on the first cell of
    ''' the first visible row. Any other Tab returns False, so normal focus movement handles it
    ''' inside the window.
    ''' </summary>
    Public Function HandleKey(ByVal key As Keys) As Boolean
        Dim handled As Boolean = False
        If key = Keys.Tab Then
            If currentColumn = columnCount - 1 AndAlso currentRow = scroller.VerticalScrollPosition + visibleRows - 1 Then
                CommitCell(GetCurrentCell())
                currentRow += 1
                currentColumn = 0
                If currentRow >= Pairs.Count Then
                    ' Tabbing past the end grows Pairs with blank pairs so that the new row exists
                    ' before it is scrolled into view.
                    For index As Integer = Pairs.Count To currentRow
                        Pairs.Add(New KeyValuePair(Of String, String)("", ""))
                    Next
                    scroller.VerticalScrollHeight = Pairs.Count
                End If
                EnsureRowVisible(currentRow)
                GetCurrentCell().FocusControl()
                handled = True
            End If
        ElseIf key = (Keys.Shift Or Keys.Tab) AndAlso currentColumn = 0 AndAlso currentRow = scroller.VerticalScrollPosition Then
            If currentRow > 0 Then
                CommitCell(GetCurrentCell())
                currentRow -= 1
                currentColumn = columnCount - 1
                EnsureRowVisible(currentRow)
                GetCurrentCell().FocusControl()
            End If
            ' Shift+Tab at row 0 is still reported as handled, so focus does not leave the grid
            ' backwards.
            handled = True
        End If
        Return handled
    End Function

    Private Sub Cell_Enter(ByVal sender As Object, ByVal e As EventArgs)
        Dim cell As TooltipControl = DirectCast(sender, TooltipControl)
        ' For two columns and scroll position 5, a cell with TabIndex 13 maps to row 5 + 3 \ 2 = 6
        ' and column 13 Mod 2 = 1, the value cell.
        currentRow = scroller.VerticalScrollPosition + (cell.TabIndex - 10) \ columnCount
        currentColumn = cell.TabIndex Mod columnCount
        ' Entering an empty value cell without Shift held copies the key beside it, TabIndex - 11
        ' being the cell to its left. A leading "composer:" is stripped, nine characters, and the
        ' result is committed at once.
        If columnCount > 1 AndAlso Not useComboForValue AndAlso cell.TabIndex Mod 2 = 1 AndAlso cell.Text.Length = 0 AndAlso (Control.ModifierKeys And Keys.Shift) = 0 Then
            cell.Text = Cells(cell.TabIndex - 11).Text
            If cell.Text.StartsWith("composer:", StringComparison.OrdinalIgnoreCase) Then
                cell.Text = cell.Text.Substring(9)
            End If
            CommitCell(cell)
        End If
    End Sub

    Private Sub Cell_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim direction As Integer = 0
        Dim column, index, offset As Integer
        Dim texts As String()
        Dim swapped As KeyValuePair(Of String, String)
        ' Up at row 0 leaves direction at 0, so nothing moves.
        If e.KeyCode = Keys.Up Then
            If currentRow > 0 Then
                CommitCell(DirectCast(sender, TooltipControl))
                direction = -1
                currentRow -= 1
            End If
        ElseIf e.KeyCode = Keys.Down Then
            CommitCell(DirectCast(sender, TooltipControl))
            direction = 1
            currentRow += 1
            ' Moving down past the last pair appends a blank pair, just as Tab does.
            If currentRow >= Pairs.Count Then
                For added As Integer = Pairs.Count To currentRow
                    Pairs.Add(New KeyValuePair(Of String, String)("", ""))
                Next
                scroller.VerticalScrollHeight = Pairs.Count
            End If
        End If
        If direction <> 0 Then
            EnsureRowVisible(currentRow)
            GetCurrentCell().FocusControl()
            ' Alt+Up or Alt+Down also swaps the row left behind with the new row, in both the
            ' cells and Pairs, so the row travels with the cursor. For example, Alt+Down from row
            ' 2 swaps Pairs(2) and Pairs(3). index is computed after EnsureRowVisible, so it uses
            ' the updated scroll position.
            If e.Alt Then
                e.Handled = True
                offset = columnCount * -direction
                texts = New String(columnCount - 1) {}
                For column = 0 To columnCount - 1
                    index = currentRow * columnCount + column - scroller.VerticalScrollPosition * columnCount
                    texts(column) = Cells(index + offset).Text
                    Cells(index + offset).Text = Cells(index).Text
                    Cells(index).Text = texts(column)
                Next
                swapped = Pairs(currentRow - direction)
                Pairs(currentRow - direction) = Pairs(currentRow)
                Pairs(currentRow) = swapped
            End If
        End If
    End Sub

    Private Sub Cell_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Copies the delegate to a local first, so a concurrent removal cannot leave it Nothing
        ' between the check and the call.
        Dim handler As EventHandler = contentChangedHandler
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub

    Private Sub Cell_Leave(ByVal sender As Object, ByVal e As EventArgs)
        CommitCell(DirectCast(sender, TooltipControl))
    End Sub

    ''' <summary>
    ''' KeyValuePair cannot be changed in place, so the pair is rebuilt with the edited side and the
    ''' other side kept. Missing rows up to the target are filled with blank pairs first.
    ''' </summary>
    Private Sub CommitCell(ByVal cell As TooltipControl)
        Dim row As Integer = (scroller.VerticalScrollPosition * columnCount + cell.TabIndex - 10) \ columnCount
        If row >= Pairs.Count Then
            For index As Integer = Pairs.Count To row
                Pairs.Add(New KeyValuePair(Of String, String)("", ""))
            Next
        End If
        If cell.TabIndex Mod columnCount = 0 Then
            Pairs(row) = New KeyValuePair(Of String, String)(cell.Text, Pairs(row).Value)
            Return
        End If
        Pairs(row) = New KeyValuePair(Of String, String)(Pairs(row).Key, cell.Text)
    End Sub

    Private Sub TextEditor_CellEdited(ByVal sender As Object, ByVal e As EventArgs)
        Dim handler As EventHandler = contentChangedHandler
        If handler IsNot Nothing Then
            handler.Invoke(Me, e)
        End If
    End Sub

    Private Sub InsertButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim button As MessageButton = DirectCast(sender, MessageButton)
        ' The button Tag is the visible row index. The new blank row goes just below it, and the
        ' position is clamped to Count. For example, Tag 2 at scroll 10 aims at row 13, but with 8
        ' pairs it appends at 8.
        currentRow = DirectCast(button.Tag, Integer) + scroller.VerticalScrollPosition + 1
        currentColumn = 0
        If currentRow > Pairs.Count Then
            currentRow = Pairs.Count
        End If
        Pairs.Insert(currentRow, New KeyValuePair(Of String, String)("", ""))
        scroller.VerticalScrollHeight = Pairs.Count
        EnsureRowVisible(currentRow)
        RefreshCells()
    End Sub

    Private Sub RemoveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Pairs.Count > 0 Then
            Dim button As MessageButton = DirectCast(sender, MessageButton)
            ' A click on a visible row that has no pair behind it does nothing.
            currentRow = DirectCast(button.Tag, Integer) + scroller.VerticalScrollPosition
            If currentRow < Pairs.Count Then
                Pairs.RemoveAt(currentRow)
                RefreshCells()
                scroller.VerticalScrollHeight = Pairs.Count
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls by the least amount needed. With 5 visible rows at position 0, row 7 sets the
    ''' position to 3, so rows 3 to 7 are shown.
    ''' </summary>
    Private Sub EnsureRowVisible(ByVal row As Integer)
        If row < scroller.VerticalScrollPosition Then
            scroller.VerticalScrollPosition = row
            Return
        End If
        If row >= scroller.VerticalScrollPosition + visibleRows Then
            scroller.VerticalScrollPosition = row - (visibleRows - 1)
        End If
    End Sub

    Private Sub Scroller_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        RefreshCells()
    End Sub

    Private Sub RefreshCells()
        Dim firstRow As Integer = scroller.VerticalScrollPosition
        Dim index As Integer = 0
        For row As Integer = 0 To visibleRows - 1
            ' Rows beyond the end of Pairs are blanked, so cells left over from a longer list do
            ' not keep stale text.
            If firstRow + row >= Pairs.Count Then
                Cells(index).Text = ""
                index += 1
                If columnCount > 1 Then
                    Cells(index).Text = ""
                    index += 1
                End If
            Else
                Cells(index).Text = Pairs(firstRow + row).Key
                index += 1
                If columnCount > 1 Then
                    Cells(index).Text = Pairs(firstRow + row).Value
                    index += 1
                End If
            End If
        Next
    End Sub

    Private Sub ModeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The flag flips before listeners are invoked, so handlers already see the new mode.
        IsGridMode = Not IsGridMode
        FileServices.SuspendDrawing(hostControl)
        Try
            Dim enabled As Boolean
            Dim handler As EventHandler = modeToggledHandler
            If handler IsNot Nothing Then
                handler.Invoke(Me, EventArgs.Empty)
            End If
            If IsGridMode Then
                scroller.DetachFromParent()
                DirectCast(textEditor, ScrollHost).AttachToParent(hostControl)
                DirectCast(textEditor, ScrollHost).BringForward()
                PairsToText()
                ' In text mode the editor's own edit callback feeds the content-changed event.
                ' Removing it later with a freshly built delegate works because delegates compare
                ' equal by target and method.
                textEditor.AddCellEditHandler(New TextBoxControl.CellEditHandler(AddressOf TextEditor_CellEdited))
                textEditor.SelectRange(0, 0)
                textEditor.FocusControl()
                modeButton.Text = Localiser.GetText("aSplit.msg.ShowAsGr", "Show as Grid")
            Else
                textEditor.RemoveCellEditHandler(New TextBoxControl.CellEditHandler(AddressOf TextEditor_CellEdited))
                DirectCast(textEditor, ScrollHost).DetachFromParent()
                scroller.AttachToParent(hostControl)
                ' Returning to the grid resets the scroll and cursor to the top before reparsing,
                ' because the text may now yield fewer rows.
                scroller.VerticalScrollPosition = 0
                currentRow = 0
                currentColumn = 0
                TextToPairs()
                scroller.VerticalScrollHeight = Pairs.Count
                RefreshCells()
                modeButton.Text = Localiser.GetText("aSplit.msg.ShowAsTx", "Show as Text")
            End If
            enabled = Not IsGridMode
            ' Both cells and row buttons are disabled while the text editor is shown, and
            ' re-enabled when the grid returns.
            For row As Integer = 0 To visibleRows - 1
                If columnCount = 1 Then
                    Cells(row).SetEnabled(enabled)
                Else
                    Cells(row * 2).SetEnabled(enabled)
                    Cells(row * 2 + 1).SetEnabled(enabled)
                End If
                rowButtons(row * 2).SetEnabled(enabled)
                rowButtons(row * 2 + 1).SetEnabled(enabled)
            Next
        Finally
            FileServices.ResumeDrawing(hostControl)
        End Try
        ' Focus and z-order are set after ResumeDrawing, so the grid is painted and visible before
        ' it takes focus.
        If Not IsGridMode Then
            scroller.SendToBack()
            GetCurrentCell().FocusControl()
        End If
    End Sub

    Private Sub PairsToText()
        ' The builder is reused between switches, and its length is reset rather than a new
        ' builder being allocated.
        If textBuilder Is Nothing Then
            textBuilder = New StringBuilder(8192)
        Else
            textBuilder.Length = 0
        End If
        For index As Integer = 0 To Pairs.Count - 1
            Dim pair As KeyValuePair(Of String, String) = Pairs(index)
            ' Pairs with an empty key are left out, so a value without a key is lost on the round
            ' trip through text. A one-character separator such as ";" gives "k; v", while a
            ' longer one gets a space on both sides, as in "k -> v".
            If pair.Key.Length > 0 Then
                textBuilder.Append(pair.Key)
                If pair.Value.Length > 0 Then
                    If separator.Length > 1 Then
                        textBuilder.Append(" "c)
                    End If
                    textBuilder.Append(separator)
                    textBuilder.Append(" "c)
                    textBuilder.Append(pair.Value)
                End If
                textBuilder.Append(vbCrLf)
            End If
        Next
        textEditor.Text = textBuilder.ToString()
    End Sub

    Private Sub TextToPairs()
        Dim line As String
        Dim index, position As Integer
        ' Empty lines are dropped. Lines holding only spaces survive and become pairs with an
        ' empty key.
        Dim lines As String() = textEditor.Text.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Pairs.Clear()
        For index = 0 To lines.Length - 1
            line = lines(index)
            If separator.Length = 0 Then
                Pairs.Add(New KeyValuePair(Of String, String)(line.Trim(), ""))
            Else
                ' The line is split at the last occurrence of the separator. With ":" the line "a:
                ' b: c" gives key "a: b" and value "c", and a line without the separator becomes a
                ' key with an empty value.
                position = line.LastIndexOf(separator)
                If position = -1 Then
                    Pairs.Add(New KeyValuePair(Of String, String)(line.Trim(), ""))
                Else
                    Pairs.Add(New KeyValuePair(Of String, String)(line.Substring(0, position).Trim(), line.Substring(position + separator.Length).Trim()))
                End If
            End If
        Next
    End Sub
End Class
