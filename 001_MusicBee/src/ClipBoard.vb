' Holds two pop-up forms. PromptDialog is a modal prompt with a message, a grid of options, an
' optional check box and Yes/No buttons; ShowPromptCore configures it and turns its outcome into
' either a DialogResult or a selected index, with an optional callback able to veto closing.
' TagValueDropdown is an overlay owned by the main window that lists tag values. It installs an
' application-wide message filter to close itself on outside clicks or a key message, forwards
' wheel messages to its grid, follows the main window when it moves, and reports selections
' through a delegate that is updated without locks.
Imports System.ComponentModel
Imports System.Threading
Imports MusicBee.Media

Partial Friend NotInheritable Class PromptDialog
    Inherits FormBase

    ''' <summary>
    ''' Set by the skip links, and by Yes when a callback exists; ShowPromptCore returns -2 when it
    ''' is set and Yes was not the result.
    ''' </summary>
    Public WasDismissed As Boolean
    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _optionCheckBox As CheckBoxControl2
    Private ReadOnly _optionsGrid As GridControlBase
    Private ReadOnly _messageLabel As TextLabel
    Private ReadOnly _yesButton As MessageButton
    Private ReadOnly _noButton As MessageButton
    Private ReadOnly _extraButton As MessageButton
    ''' <summary>
    ''' May be Nothing; when present, Yes invokes it and stays open if it sets Cancel.
    ''' </summary>
    Private ReadOnly _yesCallback As CancelEventHandler

    ''' <summary>
    ''' On a user close, the owner is re-activated so focus returns to it rather than another
    ''' window.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If Me.Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
            Me.Owner.Activate()
        End If
    End Sub

    Public Function GetResultIndex() As Integer
        Return _optionsGrid.aohb
    End Function

    Private Sub SetListFont(ByVal listFont As Font)
        If listFont IsNot Nothing Then
            _optionsGrid.Font = listFont
        End If
    End Sub

    ''' <summary>
    ''' Returns a plain DialogResult with no check box and no index; the check value is a local that
    ''' is discarded.
    ''' </summary>
    Public Shared Function ShowPrompt(ByVal owner As Form, ByVal title As String, ByVal message As String, ByVal options As String(), ByVal defaultIndex As Integer, ByVal yesText As String, ByVal noText As String, ByVal compactButtons As Boolean) As DialogResult
        Dim checkValue As Boolean = False
        Return CType(ShowPromptCore(owner, title, message, options, Nothing, checkValue, defaultIndex, yesText, noText, Nothing, False, Nothing, False, compactButtons), DialogResult)
    End Function

    Public Shared Function ShowYesNoPrompt(ByVal owner As Form, ByVal message As String, ByVal options As String(), ByVal checkText As String, ByRef checkValue As Boolean, ByVal defaultIndex As Integer) As DialogResult
        Return CType(ShowPromptCore(owner, Nothing, message, options, checkText, checkValue, -defaultIndex, Localiser.GetText("Main.btn.Yes", "Yes"), Localiser.GetText("Main.btn.No", "No"), Nothing, False, Nothing, False, False), DialogResult)
    End Function

    ''' <summary>
    ''' When returnIndex is False the DialogResult is returned as an Integer. Otherwise Yes returns
    ''' the grid's aohb, a dismissed dialog returns -2, and anything else returns -1.
    ''' </summary>
    Private Shared Function ShowPromptCore(ByVal owner As Form, ByVal title As String, ByVal message As String, ByVal options As String(), ByVal checkText As String, ByRef checkValue As Boolean, ByVal defaultIndex As Integer, ByVal yesText As String, ByVal noText As String, ByVal listFont As Font, ByVal returnIndex As Boolean, ByVal yesCallback As CancelEventHandler, ByVal itemsCheckable As Boolean, ByVal compactButtons As Boolean) As Integer
        Using form As New PromptDialog(defaultIndex, itemsCheckable, compactButtons, yesCallback)
            form.Owner = owner
            If title IsNot Nothing Then form.Text = title
            form._messageLabel.Text = message
            form._optionsGrid.aogq = itemsCheckable
            form._optionsGrid.qus(options)
            form._yesButton.Text = yesText
            form._noButton.Text = noText
            ' Compact buttons use the small font, with widths equal to the measured text plus a
            ' scaled 10 px. They are right-aligned to the grid: if the grid's right edge is 400
            ' and No is 50 wide, No starts at 350, and a 40-wide Yes starts at 350-10-40=300 at
            ' unscaled size.
            If compactButtons Then
                form._yesButton.Font = Fonts.SmallFont
                form._yesButton.ItemWidth = TextRenderer.MeasureText(form._yesButton.Text, Fonts.SmallFont).Width + DisplayScale.ScaleTable(10)
                form._noButton.Font = Fonts.SmallFont
                form._noButton.ItemWidth = TextRenderer.MeasureText(form._noButton.Text, Fonts.SmallFont).Width + DisplayScale.ScaleTable(10)
                form._noButton.LeftEdge = form._optionsGrid.RightEdge - form._noButton.ItemWidth
                form._yesButton.LeftEdge = form._noButton.LeftEdge - DisplayScale.ScaleTable(10) - form._yesButton.ItemWidth
            End If
            ' Closing without pressing a button yields Cancel.
            form.DialogResult = DialogResult.Cancel
            If listFont IsNot Nothing Then form.SetListFont(listFont)
            If yesCallback IsNot Nothing Then form._optionsGrid.aohb = 0
            ' An empty or Nothing check text disables the check box instead of showing it blank.
            If String.IsNullOrEmpty(checkText) Then
                form._optionCheckBox.SetEnabled(False)
            Else
                form._optionCheckBox.Text = checkText
            End If
            Dim result As DialogResult = form.ShowDialog(owner)
            ' Repaints the owner right away so the area under the closed dialog is not left stale.
            If Not owner Is Nothing Then owner.Update()
            If form._optionCheckBox.Checked Then
                checkValue = False
            End If
            'return choice
            If Not returnIndex Then
                Return result
            ElseIf result = DialogResult.Yes Then
                Return form._optionsGrid.aohb
            ElseIf form.WasDismissed Then
                Return -2
            Else
                Return -1
            End If
        End Using
    End Function

    ''' <summary>
    ''' Items whose first cell starts with "-" are drawn as separators: a line across the middle in
    ''' the colour from gza(0.35), with the remaining text in bold at x=6. Items starting with a
    ''' digit are also drawn at x=6 with two leading spaces; other items are drawn at the row's own
    ''' location.
    ''' </summary>
    Private Sub OptionsGrid_PaintItem(ByVal sender As Object, ByVal e As ArtworkPaintEventArgs)
        Dim text As String = _optionsGrid.qtg(e.amew).qyb(0).qxu()
        Dim rect As Rectangle
        If text.StartsWith("-", StringComparison.Ordinal) Then
            _optionsGrid.qnq.hac.gzj(e.amev, e.amey)
            Dim lineColor As Color = _optionsGrid.qnq.hac.gza(0.35)
            ' The pen is disposed in Finally so a failed draw does not leak it.
            Dim linePen As Pen = New Pen(lineColor)
            Try
                e.amev.DrawLine(linePen, 3, e.amey.Y + e.amey.Height \ 2, e.amey.Width - 6, e.amey.Y + e.amey.Height \ 2)
            Finally
                linePen.Dispose()
            End Try
            rect = e.amey
            TextRenderer.DrawText(e.amev, text.Substring(1), Fonts.BoldFont, New Point(6, rect.Y), lineColor, _optionsGrid.qnq.hac.gyq, TextFormatFlags.NoPrefix Or TextFormatFlags.LeftAndRightPadding)
        Else
            Dim pt As Point
            rect = e.amey
            pt = rect.Location
            If Char.IsDigit(text.Chars(0)) Then
                pt.X = 6
                text = "  " & text
            End If
            TextRenderer.DrawText(e.amev, text, Fonts.BaseFont, pt, e.amfa.gyt, TextFormatFlags.NoPrefix Or TextFormatFlags.LeftAndRightPadding)
        End If
    End Sub

    ''' <summary>
    ''' Marks the prompt dismissed, runs the callback ignoring its Cancel, and relabels No with
    ''' Localiser.agbr; the dialog stays open until a button closes it.
    ''' </summary>
    Private Sub SkipLink_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Me.WasDismissed = True
        Dim e1 As New CancelEventArgs
        _yesCallback.Invoke(Me, e1)
        _noButton.Text = Localiser.agbr
    End Sub

    Private Sub SkipLink_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.WasDismissed = True
        Dim e1 As New CancelEventArgs
        _yesCallback.Invoke(Me, e1)
        _noButton.Text = Localiser.agbr
    End Sub

    ''' <summary>
    ''' WasDismissed is set before the callback runs, so it remains True even when the callback
    ''' cancels and the dialog stays open.
    ''' </summary>
    Private Sub YesButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If _yesCallback IsNot Nothing Then
            WasDismissed = True
            Dim e1 As New CancelEventArgs
            _yesCallback.Invoke(Me, e1)
            If e1.Cancel Then Return
        End If
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub NoButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.No
        _noButton.DialogResult = DialogResult.No
        Me.Close()
    End Sub
End Class

''' <summary>
''' Dropdown overlay for picking values of one tag; row 0 is handled specially, and rows 1 onward
''' map to _values by the same index.
''' </summary>
Friend NotInheritable Class TagValueDropdown
    Inherits OverlayForm
    Implements IMessageFilter

    ''' <summary>
    ''' Multicast handler, changed only through the lock-free add and remove below.
    ''' </summary>
    Private _valueChanged As ValueChangedHandler
    Private ReadOnly _optionCheckBox As CheckBoxControl
    Private ReadOnly _markCheckBox As CheckBoxControl
    Private ReadOnly _valuesGrid As GridControlBase
    Private ReadOnly _tag As TagCode
    Private ReadOnly _values As String()
    Private _offset As Point

    ''' <summary>
    ''' Retries until CompareExchange finds the field unchanged since it was read, so a concurrent
    ''' add or remove is never overwritten.
    ''' </summary>
    Public Sub AddValueChanged(ByVal handler As ValueChangedHandler)
        Dim current As ValueChangedHandler = _valueChanged
        Dim previous As ValueChangedHandler
        Do
            previous = current
            Dim combined As ValueChangedHandler = DirectCast([Delegate].Combine(previous, handler), ValueChangedHandler)
            current = Interlocked.CompareExchange(_valueChanged, combined, previous)
        Loop While current IsNot previous
    End Sub

    Public Sub RemoveValueChanged(ByVal handler As ValueChangedHandler)
        Dim current As ValueChangedHandler = _valueChanged
        Dim previous As ValueChangedHandler
        Do
            previous = current
            Dim remaining As ValueChangedHandler = DirectCast([Delegate].Remove(previous, handler), ValueChangedHandler)
            current = Interlocked.CompareExchange(_valueChanged, remaining, previous)
        Loop While current IsNot previous
    End Sub

    ''' <summary>
    ''' Undoes the filter and event registration done in OnCreateControl; the two must stay paired,
    ''' or the main window keeps a reference to a disposed form.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Application.RemoveMessageFilter(Me)
        RemoveHandler Program.MainWindow.LocationChanged, AddressOf MainWindow_LocationChanged
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnCreateControl()
        Application.AddMessageFilter(Me)
        ' The offset is stored relative to the main window's client area so the overlay can follow
        ' that window.
        _offset = Program.MainWindow.PointToClient(Location)
        AddHandler Program.MainWindow.LocationChanged, AddressOf MainWindow_LocationChanged
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.Clear(BarImageRenderer.Shell.xtk.RenderHelper.gyq)
        BarImageRenderer.Shell.xtk.RenderHelper.gzk(e.Graphics, New Rectangle(0, 0, Me.Width, Me.Height))
    End Sub

    Public Sub AttachToMainForm()
        MyBase.ShowOwned(Program.MainWindow)
    End Sub

    ''' <summary>
    ''' The filter sees every message on the application thread. For 513 or 161, the overlay
    ''' disposes itself and swallows the message when yfu(Handle, m.HWnd) returns False. Message 258
    ''' with wParam 27 also disposes it. Exceptions during disposal are ignored.
    ''' </summary>
    Private Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If m.Msg = 513 OrElse m.Msg = 161 Then
            Try
                If Not FileServices.yfu(Handle, m.HWnd) Then
                    MyBase.Dispose()
                    Return True
                End If
            Catch
            End Try
        ElseIf m.Msg = 258 AndAlso m.WParam.ToInt32() = 27 Then
            Try
                MyBase.Dispose()
                Return True
            Catch
            End Try
        ElseIf m.Msg = 522 AndAlso m.HWnd <> _valuesGrid.Handle AndAlso _valuesGrid.ClientRectangle().Contains(_valuesGrid.PointToClient(MousePosition)) Then
            ' Shifting the Int64 left then right by 32 keeps only the low 32 bits, sign-extended,
            ' so CInt cannot overflow when a 64-bit wParam has upper bits set.
            FileServices.ycv(_valuesGrid.aogv, 522, CInt((m.WParam.ToInt64() << 32) >> 32), m.LParam.ToInt32())
            Return True
        End If
        Return False
    End Function

    Private Sub MainWindow_LocationChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Keeps the overlay at the same offset from the main window as it moves.
        Location = Program.MainWindow.PointToScreen(_offset)
    End Sub

    Private Sub CheckBox_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' A non-forced update is run only while the check box's aoju is true, so nothing is raised
        ' when no values are selected.
        If DirectCast(sender, CheckBoxControl).aoju Then UpdateSelection(False)
    End Sub

    Private Sub ValuesGrid_ItemClicked(ByVal sender As Object, ByVal e As IndexEventArgs)
        ' Row 0 calls quv and qvh on the grid and then reports Nothing as the values.
        If e.Index = 0 Then
            _valuesGrid.quv()
            _valuesGrid.qvh()
            If _valueChanged IsNot Nothing Then
                _valueChanged.Invoke(_tag, _markCheckBox.aoju, Nothing)
            End If
        Else
            UpdateSelection(True)
        End If
    End Sub

    ''' <summary>
    ''' Collects rows 1 and above that qti reports, mapping row 1 to "" when it holds
    ''' Localiser.agbo. Example: {x, agbo, "Rock", "Pop"} with rows 1 and 3 gives {"", "Pop"}. The
    ''' handler is raised when forced or when any value is selected, with Nothing when the list is
    ''' empty.
    ''' </summary>
    Private Sub UpdateSelection(ByVal force As Boolean)
        Dim selectedValues As New List(Of String)
        Dim i As Integer
        Dim n As Integer = _values.Length - 1
        For i = 1 To n
            If _valuesGrid.qti(i) Then
                If i = 1 AndAlso _values(1) = Localiser.agbo Then
                    selectedValues.Add("")
                Else
                    selectedValues.Add(_values(i))
                End If
            End If
        Next
        If force OrElse selectedValues.Count > 0 Then
            If _valueChanged IsNot Nothing Then
                _valueChanged.Invoke(_tag, _markCheckBox.aoju, If(selectedValues.Count = 0, Nothing, selectedValues.ToArray()))
            End If
        End If
    End Sub

    Public Delegate Sub ValueChangedHandler(ByVal tag As TagCode, ByVal marked As Boolean, ByVal values As String())
End Class
