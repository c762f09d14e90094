' Edits the cue sheet tag of one media file in a modal dialog. The constructor builds and
' localises the layout. Load must then be given the file, so that its tag is split into an
' optional leading type marker and the editable text. The Update button parses the edited text,
' asks before saving text that fails to parse, and writes the marker and text back to the same tag
' before closing.
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class CueSheetEditor
    Inherits Form
    ''' <summary>
    ''' Layout is suspended while the label, text box and two buttons are positioned and added, and
    ''' dialogLocation is the requested screen position for the dialog.
    ''' </summary>
    Public Sub New(ByVal dialogLocation As Point)
        Me.SuspendLayout()
        Me.mainPanel.SuspendLayout()
        Me.cuesheetLabel.Location = New Point(15, 14)
        Me.cuesheetLabel.Size = New Size(57, 17)
        Me.cuesheetLabel.Text = Localisation.GetTranslation("Cue.ctl.6CC3DA9F", "cuesheet:")
        Me.cuesheetTextBox.Location = New Point(14, 32)
        Me.cuesheetTextBox.MultiLine = True
        Me.cuesheetTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.cuesheetTextBox.Size = New Size(324, 270)
        Me.cuesheetTextBox.TabIndex = 1
        Me.actionButton.Location = New Point(189, 323)
        Me.actionButton.Padding = New Padding(0)
        Me.actionButton.Size = New Size(70, 21)
        Me.actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")
        Me.closeButton.DialogResult = DialogResult.Cancel
        Me.closeButton.Location = New Point(269, 323)
        Me.closeButton.Size = New Size(70, 21)
        Me.closeButton.Text = Localisation.CloseValue
        Me.mainPanel.Size = New Size(354, 356)
        Me.mainPanel.ShowBorders = True
        Me.mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.cuesheetLabel, Me.cuesheetTextBox, Me.actionButton, Me.closeButton})
        ' The panel is scaled to the current font before its size sets the client size, so the
        ' window fits the scaled controls; SetClientSize also supplies the panel's location.
        Me.mainPanel.ScaleToFont()
        Me.mainPanel.Location = MyBase.SetClientSize(Me.mainPanel.Size)
        MyBase.Controls.Add(Me.mainPanel)
        Me.mainPanel.ResumeLayout()
        MyBase.Text = Localisation.GetTranslation("Cue.frm.1555CA18", "Cuesheet Editor")
        Me.AcceptButton = Me.actionButton
        Me.CancelButton = Me.closeButton
        ' The result starts as Cancel, so closing the window without a successful update reports
        ' Cancel to the caller.
        Me.DialogResult = DialogResult.Cancel
        Form.SetBoundedLocation(Me, dialogLocation, True)
        Me.ResumeLayout()
        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
    End Sub

    Private isLoadCompleted As Boolean = False
    Private parentFile As MediaFile
    Private sheetType As CueSheetType
    Private ReadOnly mainPanel As New Panel()
    Private ReadOnly cuesheetLabel As New Label()
    Private ReadOnly cuesheetTextBox As New TextBox()
    Private ReadOnly actionButton As New Button()
    Private ReadOnly closeButton As New Button()

    Public Sub Load(ByVal parentFile As MediaFile)
        Me.parentFile = parentFile
        Me.cuesheetTextBox.Text = parentFile(TagCode.FileCueSheet)
        ' An empty tag has no first character, and a first character whose code is above
        ' CueSheetType.LastValidType is ordinary cue sheet text, so in both cases the whole text
        ' is kept and treated as embedded.
        If Me.cuesheetTextBox.Text.Length = 0 OrElse AscW(Me.cuesheetTextBox.Text.Chars(0)) > CueSheetType.LastValidType Then
            Me.sheetType = CueSheetType.Embedded
        Else
            ' Otherwise the first character is a type marker: its code becomes the sheet type and
            ' it is removed from the text shown for editing.
            Me.sheetType = CType(AscW(Me.cuesheetTextBox.Text.Chars(0)), CueSheetType)
            Me.cuesheetTextBox.Text = Me.cuesheetTextBox.Text.Substring(1)
        End If
        Me.isLoadCompleted = True
    End Sub

    ''' <summary>
    ''' Load must have run first, because the parse uses the parent file's folder and the result is
    ''' written to that file.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim result As DialogResult = DialogResult.Yes
        Dim cuesheetParser As New CueSheet()
        ' Trailing whitespace is trimmed before parsing, and the trimmed text is also what gets
        ' saved.
        Me.cuesheetTextBox.Text = Me.cuesheetTextBox.Text.TrimEnd()
        Dim errorLine As String = cuesheetParser.Parse(Me.cuesheetTextBox.Text, Me.parentFile.Url.FolderPath)
        If errorLine IsNot Nothing Then
            errorLine = errorLine.Replace(vbCr, "")
            ' Carriage returns are removed and the line is cut to 64 characters plus an ellipsis,
            ' so a 100-character line shows as its first 64 characters followed by three dots.
            If errorLine.Length > 64 Then
                errorLine = errorLine.Substring(0, 64) & "..."
            End If
            result = ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, String.Format(Localisation.GetTranslation("Cue.msg.Utpltca", "Unable to parse line: '{0}'{1}Save this cuesheet anyway?"), errorLine, Environment.NewLine), MessageBoxButtons.YesNoCancel, DialogResult.Yes)
            ' Cancel leaves the dialog open with the text unchanged so editing can continue; No
            ' falls through and closes without saving.
            If result = DialogResult.Cancel Then
                Return
            End If
        End If
        If result = DialogResult.Yes Then
            ' An empty text clears the tag, an embedded sheet is stored as the bare text, and any
            ' other type gets its marker character put back in front, the reverse of Load.
            Me.parentFile(TagCode.FileCueSheet) = If(Me.cuesheetTextBox.Text.Length = 0, "", If(Me.sheetType = CueSheetType.Embedded, Me.cuesheetTextBox.Text, ChrW(CInt(Me.sheetType)) & Me.cuesheetTextBox.Text))
            MyBase.DialogResult = DialogResult.OK
        Else
            MyBase.DialogResult = DialogResult.Cancel
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing here keeps the Cancel result set in the constructor.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub
End Class
