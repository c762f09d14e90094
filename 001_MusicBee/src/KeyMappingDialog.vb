' Dialog for editing the characters used in place of invalid filename characters. Ten boxes each
' hold one replacement character, and two from/to box pairs add extra mappings. Each box is
' validated as it loses focus. The save routine writes everything into AppSettings2 and clears the
' dirty flag. OK sets DialogResult.OK only when that routine succeeds.
Imports System.ComponentModel

Friend NotInheritable Class KeyMappingDialog
   Inherits DialogFormBase
   Private ReadOnly _label1 As TextLabel
   Private ReadOnly _label2 As TextLabel
   Private ReadOnly _label3 As TextLabel
   Private ReadOnly _label4 As TextLabel
   Private ReadOnly _label5 As TextLabel
   Private ReadOnly _label6 As TextLabel
   Private ReadOnly _label7 As TextLabel
   Private ReadOnly _okButton As MessageButton
   Private ReadOnly _cancelButton As MessageButton
   Private ReadOnly _textBoxIndexes As Integer()
   Private ReadOnly _invalidChars As Char()

   ''' <summary>
   ''' The first entry in _textBoxIndexes receives focus, so its order controls which box the user
   ''' starts in.
   ''' </summary>
   Protected Overrides Sub OnShown(ByVal e As EventArgs)
      CType(_presenter.Controls(_textBoxIndexes(0)), TooltipControl).FocusControl()
   End Sub

   ''' <summary>
   ''' Rejects a box whose first character appears in _invalidChars, but a leading space always
   ''' passes. An empty box also passes.
   ''' </summary>
   Private Sub ValidateReplacementText(ByVal sender As Object, ByVal e As CancelEventArgs)
      Dim editBox As TextBoxControl = CType(sender, TextBoxControl)
      If editBox.Text.Length > 0 AndAlso editBox.Text.Chars(0) <> " "c AndAlso Array.IndexOf(_invalidChars, editBox.Text.Chars(0)) <> -1 Then
         e.Cancel = True
         MessageDialog.ShowError(String.Format(Localiser.GetText("Char.msg.Ycuiaf", "You cannot use '{0}' in a filename."), editBox.Text))
      End If
   End Sub

   ''' <summary>
   ''' Saves the ten single-character boxes, then the two mapping pairs. It always returns True.
   ''' </summary>
   Protected Overrides Function __n65d06add8a1d88026296d23c() As Boolean
      Dim mappings As List(Of KeyValuePair(Of Char, String))
      For index As Integer = 0 To 9
         Dim entry As String = _presenter.Controls(_textBoxIndexes(index)).Text
         ' An empty box is stored as ChrW(0), and any text past its first character is discarded.
         If entry.Length = 0 Then
            AppSettings2.InvalidCharReplacements(index) = ChrW(0)
         Else
            AppSettings2.InvalidCharReplacements(index) = entry.Chars(0)
         End If
      Next
      mappings = New List(Of KeyValuePair(Of Char, String))()
      For index As Integer = 10 To 11
         ' The source box of a pair is taken from the control one position before its target box.
         ' For example, entry 10 pairs control _textBoxIndexes(10) - 1 with control
         ' _textBoxIndexes(10).
         Dim fromText As String = _presenter.Controls(_textBoxIndexes(index) - 1).Text
         Dim toText As String = _presenter.Controls(_textBoxIndexes(index)).Text
         ' A pair with an empty source is skipped. An empty target is kept as an empty replacement
         ' string.
         If fromText.Length > 0 Then
            mappings.Add(New KeyValuePair(Of Char, String)(fromText.Chars(0), toText))
         End If
      Next
      AppSettings2.InvalidCharMappings = mappings.ToArray()
      _presenter.SetDirty(False)
      Return True
   End Function

   Private Sub OkButtonClick(ByVal sender As Object, ByVal e As EventArgs)
      If __n65d06add8a1d88026296d23c() Then
         Me.DialogResult = DialogResult.OK
      End If
   End Sub

   Private Sub CancelButtonClick(ByVal sender As Object, ByVal e As EventArgs)
      Me.DialogResult = DialogResult.Cancel
   End Sub
End Class
