Partial Friend NotInheritable Class MusicBeeMain
    Inherits MusicBee.Controls.Form
    Implements MusicBeeParentWindow, IHeaderPanel, IMessageFilter

    ''' <summary>
    ''' Edits the command buttons of the main window (GuiSettings.Hotkeys.Buttons): each is a
    ''' command and the label its button shows. OK keeps the list.
    ''' </summary>
    Friend NotInheritable Class CommandButtonsEditor
        Inherits MusicBee.Controls.Form

        ''' <summary>
        ''' Holds the editable copy of the button list; GuiSettings.Hotkeys.Buttons changes only
        ''' when OK copies these items back, so Remove and Add leave the settings untouched until
        ''' then.
        ''' </summary>
        Private ReadOnly buttonsList As New ListBox
        Private ReadOnly commandBox As New ComboBox
        Private ReadOnly labelBox As New TextBox
        Private ReadOnly addButton As New Button
        Private ReadOnly removeButton As New Button
        Private ReadOnly okButton As New Button
        Private ReadOnly cancelButton As New Button

        Public Sub New(location As Point)
            MyBase.New(False)
            SuspendLayout()
            DisableControlsBox()
            Text = Localisation.GetTranslation("Sys.msg.ComBut", "Command Buttons")
            Font = Fonts.Default
            ClientSize = New Size(CInt(420 * Display.DpiScale), CInt(300 * Display.DpiScale))
            Dim margin As Integer = Display.DpiScaledPx(10)
            Dim rowHeight As Integer = Display.DpiScaledPx(26)
            Dim buttonWidth As Integer = Display.DpiScaledPx(80)
            ' The list leaves room for the side buttons and three rows below it (command, label,
            ' OK), plus four margins. With a 420 by 300 area, margin 10, row 26 and button 80, it
            ' is 420 - 30 - 80 = 310 wide and 300 - 40 - 78 = 182 high.
            buttonsList.Bounds = New Rectangle(margin, margin, ClientSize.Width - 3 * margin - buttonWidth, ClientSize.Height - 4 * margin - 3 * rowHeight)
            removeButton.Bounds = New Rectangle(buttonsList.Right + margin, margin, buttonWidth, rowHeight)
            removeButton.Text = Localisation.GetTranslation("Sys.msg.Remove", "Remove")
            commandBox.Bounds = New Rectangle(margin, buttonsList.Bottom + margin, buttonsList.Width, rowHeight)
            commandBox.DropDownStyle = ComboBoxStyle.DropDownList
            ' The label box sits half a margin under the command box, and Add shares its row, so a
            ' command and its label are entered together.
            labelBox.Bounds = New Rectangle(margin, commandBox.Bottom + margin \ 2, buttonsList.Width, rowHeight)
            addButton.Bounds = New Rectangle(buttonsList.Right + margin, labelBox.Top, buttonWidth, rowHeight)
            addButton.Text = Localisation.GetTranslation("Sys.msg.Add", "Add")
            ' OK goes left of Cancel on the bottom row. In the same example OK is at x = 420 - 2 *
            ' 90 = 240, Cancel at 420 - 90 = 330, and both are at y = 300 - 36 = 264.
            okButton.Bounds = New Rectangle(ClientSize.Width - 2 * (buttonWidth + margin), ClientSize.Height - margin - rowHeight, buttonWidth, rowHeight)
            okButton.Text = Localisation.GetTranslation("Sys.msg.OK", "OK")
            okButton.DialogResult = DialogResult.OK
            cancelButton.Bounds = New Rectangle(ClientSize.Width - buttonWidth - margin, okButton.Top, buttonWidth, rowHeight)
            cancelButton.Text = Localisation.GetTranslation("Sys.msg.Cancel", "Cancel")
            cancelButton.DialogResult = DialogResult.Cancel
            AcceptButton = okButton
            ' The field cancelButton has the same name as the form's CancelButton property once
            ' case is ignored, as Visual Basic does, so MyBase is needed to reach the property.
            MyBase.CancelButton = cancelButton
            ' Every command that has a label can have a button.
            For Each command As ApplicationCommand In [Enum].GetValues(GetType(ApplicationCommand))
                Dim label As String = CommandLabelPair.GetCommandLabel(command)
                If Not String.IsNullOrEmpty(label) Then commandBox.Items.Add(New CommandLabelPair(command, label))
            Next
            ' The saved pairs fill the list in their stored order, so the editor opens on the
            ' buttons as they are now.
            For Each pair As CommandLabelPair In GuiSettings.Hotkeys.Buttons
                buttonsList.Items.Add(pair)
            Next
            AddHandler commandBox.SelectedIndexChanged, AddressOf commandBox_SelectedIndexChanged
            AddHandler addButton.Click, AddressOf addButton_Click
            AddHandler removeButton.Click, AddressOf removeButton_Click
            AddHandler okButton.Click, AddressOf okButton_Click
            Me.Controls.AddRange(New Control() {buttonsList, removeButton, commandBox, labelBox, addButton, okButton, cancelButton})
            ResumeLayout(False)
            MusicBee.Controls.Form.SetBoundedLocation(Me, location, True)
        End Sub

        ''' <summary>A picked command proposes its own label for the button.</summary>
        Private Sub commandBox_SelectedIndexChanged(sender As Object, e As EventArgs)
            Dim pair = TryCast(commandBox.SelectedItem, CommandLabelPair)
            ' The command's own label is only a proposal; the user may edit it before Add.
            If pair IsNot Nothing Then labelBox.Text = pair.Text
        End Sub

        Private Sub addButton_Click(sender As Object, e As EventArgs)
            Dim pair = TryCast(commandBox.SelectedItem, CommandLabelPair)
            ' Adding needs a picked command and a label that is not blank after trimming. Nothing
            ' checks for duplicates, so a command can be added more than once with different
            ' labels.
            If pair Is Nothing OrElse labelBox.Text.Trim().Length = 0 Then Return
            buttonsList.Items.Add(New CommandLabelPair(pair.Command, labelBox.Text.Trim()))
        End Sub

        Private Sub removeButton_Click(sender As Object, e As EventArgs)
            ' SelectedIndex is -1 with no selection, and RemoveAt would throw on it.
            If buttonsList.SelectedIndex <> -1 Then buttonsList.Items.RemoveAt(buttonsList.SelectedIndex)
        End Sub

        Private Sub okButton_Click(sender As Object, e As EventArgs)
            ' The settings get a new list of the items in their list order. Cancel never runs
            ' this, so the saved buttons stay as they were.
            GuiSettings.Hotkeys.Buttons = buttonsList.Items.Cast(Of CommandLabelPair)().ToList()
        End Sub
    End Class

End Class
