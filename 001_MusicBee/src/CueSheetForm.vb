' Lets the user edit the cue sheet stored in a media file's FileCueSheet tag. LoadCueSheet has to
' run before the form is shown, because it stores the file and strips an optional leading mode
' character from the tag text. Saving parses the edited text against the file's folder. If parsing
' fails, the user chooses whether to save anyway, and the mode character is put back in front of
' the text before the tag is written.
Imports MusicBee.Media

Partial Friend NotInheritable Class CueSheetForm

#Region "Private Fields"

    Private cueFile As MediaFile

    Private cueSheetVersion As CueMode

#End Region

#Region "Public Methods"

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        Me.cueSheetTextBox.ajzt(0, 0)
        Me.cueSheetTextBox.FocusControl()
    End Sub

    Public Sub LoadCueSheet(ByVal cueSheet As MediaFile)
        Me.cueFile = cueSheet
        Me.cueSheetTextBox.Text = cueSheet.GetTagValue(TagCode.FileCueSheet)
        ' A first character with a code of 0 to 4 is a mode marker. For example, a tag starting
        ' with ChrW(2) sets cueSheetVersion to CueMode 2, and the box shows the rest of the text;
        ' any other start, or an empty tag, means TextOnly.
        If (Me.cueSheetTextBox.Text.Length = 0 OrElse AscW(Me.cueSheetTextBox.Text(0)) > 4) Then
            Me.cueSheetVersion = CueMode.TextOnly
        Else
            Me.cueSheetVersion = CType(AscW(Me.cueSheetTextBox.Text(0)), CueMode)
            Me.cueSheetTextBox.Text = Me.cueSheetTextBox.Text.Substring(1)
        End If
    End Sub

    Private Sub okButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.__n65d06add8a1d88026296d23c()
    End Sub

    Protected Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim dialog As DialogResult = DialogResult.Yes
        Dim cuesheetParser As CueSheet = New CueSheet()
        ' An empty separator array makes TrimEnd remove trailing whitespace, so blank lines at the
        ' end neither get parsed nor get stored.
        Me.cueSheetTextBox.Text = Me.cueSheetTextBox.Text.TrimEnd(New Char(-1) {})
        If Not cuesheetParser.ParseCueText(Me.cueSheetTextBox.Text, Me.cueFile.Path.GetDirectory()) Then
            Dim warningMsg As String = cuesheetParser.ParseError.Replace(vbCr, "")
            If (warningMsg.Length > 64) Then warningMsg = warningMsg.Substring(0, 64) & "..."
            ' No is the default answer. Yes saves anyway, No closes without saving, and Cancel
            ' returns False and leaves the form open.
            dialog = MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, String.Format(Localiser.GetText("Cue.msg.Utpltca", "Unable to parse line: '{0}'{1}Save this cuesheet anyway?"), warningMsg, Environment.NewLine), MessageBoxButtons.YesNoCancel, DialogResult.No)
            If (dialog = DialogResult.Cancel) Then Return False
        End If
        Me._presenter.SetDirty(False)
        If (dialog = DialogResult.Yes) Then
            ' An empty box clears the tag even when a mode was loaded; otherwise the mode marker
            ' read in LoadCueSheet is put back in front of the text.
            Me.cueFile.SetTagValue(TagCode.FileCueSheet, If(Me.cueSheetTextBox.Text.Length = 0, "", If(Me.cueSheetVersion = CueMode.TextOnly, Me.cueSheetTextBox.Text, CStr(ChrW(CInt(Me.cueSheetVersion))) & Me.cueSheetTextBox.Text)))
            Me.DialogResult = DialogResult.OK
        Else
            Me.DialogResult = DialogResult.Cancel
        End If
        Return True
    End Function

    Private Sub Form_Canceled(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub


#End Region

End Class
