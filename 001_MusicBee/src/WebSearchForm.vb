' A dialog that lists items in a grid or a text box and, on OK, gathers the chosen entries into
' Lines. In check mode, a click to the right of the first 21 pixels toggles the row under the
' cursor. Otherwise a single click (once _canClose is set), a double click or OK accepts.
' MarkSelected reads checked rows' values or the text box's trimmed, non-blank lines. ItemSelected
' is raised on activation when _notifyOnActivate is set. TrackChangedEventArgs reports whether a
' name changed for a ValidationFlag.
#Region "ListEditorDialog"
Friend NotInheritable Class ListEditorDialog
    Inherits FormBase

    Public Event ItemSelected As ResultHandler
    Public Event LinesAccepted As LinesHandler
    ''' <summary>
    ''' Filled by MarkSelected; it is an empty array when neither the check grid nor the text box
    ''' applies.
    ''' </summary>
    Public Lines As String()
    ''' <summary>
    ''' Gates single-click acceptance; ShowFor clears it each time the dialog is shown.
    ''' </summary>
    Private _canClose As Boolean
    Private _notifyOnActivate As Boolean
    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _label As TextLabel
    Private ReadOnly _grid As GridControlBase
    Private _showChecks As Boolean
    Private _textBox As TextBoxControl
    Private _okButton As MessageButton
    Private _cancelButton As MessageButton

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' When the user closes the dialog, the owner is activated so focus returns to it.
        If Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
            Owner.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Shows the dialog modeless and owned by the control, then gives focus back to the control.
    ''' </summary>
    Public Sub ShowFor(ByVal senderControl As Control)
        _canClose = False

        Show(senderControl)
        senderControl.Focus()
        Me.Update()
    End Sub

    Private Sub Grid_ItemActivated(ByVal sender As Object, ByVal e As EventArgs)
        ' Raises ItemSelected with the current row's qyc() value, but only when the grid reports a
        ' current row (aohb is not −1).
        If _notifyOnActivate AndAlso _grid.aohb <> -1 Then
            Me.Update()
            RaiseEvent ItemSelected(Me, _grid.qtu().qyc())
        End If
    End Sub

    Private Sub Grid_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If _showChecks Then
            If _grid.aohb <> -1 Then
                ' Clicks within the first 21 pixels are not handled here.
                If e.Location.X > 21 Then
                    Dim item As GridControlBase.GridRow = _grid.qtu()
                    item.qya(Not item.qxz())
                    Return
                End If
            End If
        ElseIf _canClose Then
            MarkSelected()
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Grid_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        MarkSelected()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Copies cell 1 of every row, one line per row; clipboard errors are ignored.
    ''' </summary>
    Private Sub CopyMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim str As String = ""
            For i As Integer = 0 To _grid.qth() - 1
                str = str & _grid.qtg(i).qyb(1).qxu() & Environment.NewLine
            Next
            Clipboard.SetText(str)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Ok_Click(ByVal sender As Object, ByVal e As EventArgs)
        MarkSelected()
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Check mode collects qyc().ToString() for each row where qti(i) is true. Text mode splits on
    ''' Environment.NewLine and keeps trimmed, non-blank lines, so "a\r\n  b \r\n \r\n" gives {"a",
    ''' "b"}.
    ''' </summary>
    Private Sub MarkSelected()
        Dim foundItems As New List(Of String)()
        If _showChecks Then
            For i As Integer = 0 To _grid.qth() - 1
                If _grid.qti(i) Then
                    foundItems.Add(_grid.qtg(i).qyc().ToString())
                End If
            Next
        ElseIf _textBox IsNot Nothing Then
            For Each item As String In _textBox.Text.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                item = item.Trim()
                If item.Length > 0 Then
                    foundItems.Add(item)
                End If
            Next
        End If
        Lines = foundItems.ToArray()
    End Sub

    Public Delegate Sub LinesHandler(ByVal sender As Object, ByVal items As String())
    Public Delegate Sub ResultHandler(ByVal sender As Object, ByVal result As Object)
End Class
#End Region

#Region "TrackChangedEventArgs"
Friend NotInheritable Class TrackChangedEventArgs
    Inherits EventArgs

    Public ReadOnly Track As ValidationFlag
    Private ReadOnly _isChanged As Boolean

    Public Sub New(ByVal source As ValidationFlag, ByVal newName As String, ByVal oldName As String)
        Me.Track = source
        ' A Nothing new name never counts as changed. Otherwise the comparison is ordinal and
        ' case-sensitive, so "abc" to "ABC" counts as a change.
        Me._isChanged = If(newName Is Nothing, False, String.Compare(newName, oldName, StringComparison.Ordinal) <> 0)
    End Sub

    Public Function IsChanged() As Boolean
        Return _isChanged
    End Function

    ''' <summary>
    ''' Also requires the same ValidationFlag instance, compared by reference.
    ''' </summary>
    Public Function IsChanged(ByVal source As ValidationFlag) As Boolean
        Return _isChanged AndAlso source Is Me.Track
    End Function
End Class
#End Region
