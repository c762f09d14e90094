' Shows a modal confirmation dialog that lists strings under a prompt label, with yes/no buttons,
' an optional apply button and an optional "don't ask again" checkbox. The public Prompt overloads
' all route into the private Prompt. It builds the dialog, fills it, shows it modally and turns
' the outcome into a DialogResult, or into a selected index with -1/-2 sentinels. GetDialog
' instead returns an unshown, taller instance with an apply handler for the caller to display. The
' constructor lays everything out at fixed unscaled coordinates and scales it to the font before
' callers adjust sizes. A single apply handler is shared by the apply button, list double-click
' and yes button, and ApplyButtonClicked records that it ran.
#Region "Imports"

Imports System.ComponentModel

#End Region ' Imports

Namespace Controls
Friend NotInheritable Class ConfirmationListDialog
    Inherits Form

#Region "Constructors"

    ''' <summary>
    ''' Set by every path that invokes the apply handler; the private Prompt reads it to return -2
    ''' when the dialog did not end with Yes.
    ''' </summary>
    Public ApplyButtonClicked As Boolean = False

    Private ReadOnly mainPanel As New Panel()
    Private ReadOnly dontAskNextTime As New CheckBox()
    Private ReadOnly itemList As New ListView()
    Private ReadOnly userPrompt As New Label()
    Private ReadOnly yesButton As New Button()
    Private ReadOnly noButton As New Button()
    ''' <summary>
    ''' Both stay Nothing unless the constructor receives an apply handler.
    ''' </summary>
    Private ReadOnly applyButton As Button = Nothing
    Private ReadOnly applyButtonClickHandler As CancelEventHandler = Nothing

    Private Sub New(ByVal formWidth As Integer, ByVal multiChoice As Boolean, ByVal useCustomButtons As Boolean, ByVal applyButtonHandler As CancelEventHandler)
        Me.SuspendLayout()
        Dim f As Font
        ' A non-positive width selects the simple yes/no layout and carries extra width as a
        ' negative number; for example extraWidth 40 arrives as -40, giving 390 - (-40) = 430,
        ' while 0 gives the base 390.
        If formWidth <= 0 Then
            Me.StartPosition = FormStartPosition.CenterParent
            f = Fonts.Default
            formWidth = 390 - formWidth
        ElseIf multiChoice Then
            Me.StartPosition = FormStartPosition.Manual
            f = Fonts.Default
            itemList.SelectionMode = SelectionMode.MultiExtended
        Else
            If applyButtonHandler IsNot Nothing Then
                Me.StartPosition = FormStartPosition.CenterParent
            Else
                Me.StartPosition = FormStartPosition.CenterScreen
            End If
            ' The small list font is used unless custom buttons were requested.
            f = If(useCustomButtons, Fonts.Default, Fonts.Small)
        End If

        Me.Text = ConfirmationDialog.ConfirmationHeaderText

        mainPanel.SuspendLayout()
        mainPanel.Controls.AddRange(New Control() {itemList, userPrompt, yesButton, noButton, dontAskNextTime})
        ' All bounds below are in unscaled units against this 222-high panel; ScaleToFont later
        ' converts them.
        mainPanel.Size = New Size(formWidth, 222)
        mainPanel.ShowBorders = True

        dontAskNextTime.Location = New Point(8, 189)
        dontAskNextTime.TabIndex = 1
        dontAskNextTime.Text = Localisation.GetTranslation("Main.msg.aawa", "always allow without asking")

        itemList.ShowHeader = False
        itemList.Font = f
        itemList.SelectionMode = SelectionMode.None
        itemList.ItemHeight = f.Height + 2
        ' Height is left at 0 here and set after scaling, once ItemHeight reflects the final font.
        itemList.Bounds = New Rectangle(8, 46, formWidth - 18, 0)
        itemList.TabStop = False
        itemList.Columns = New ListView.ColumnHeader() {New ListView.ColumnHeader()}

        userPrompt.AutoSize = False
        userPrompt.Bounds = New Rectangle(7, 12, itemList.Width, 28)
        userPrompt.TextAlign = ContentAlignment.TopLeft
        userPrompt.TextTrimStyle = TextTrimStyle.WordBreak

        yesButton.DialogResult = DialogResult.Yes
        noButton.DialogResult = DialogResult.Cancel

        If applyButtonHandler IsNot Nothing Then
            applyButton = New Button()
            applyButton.Text = Localisation.ApplyValue
            mainPanel.Controls.Add(applyButton)
            ' Three 70-wide buttons are placed 75 apart, right-aligned with an 11 margin; at width
            ' 390 they start at 159, 234 and 309, so No ends at 379.
            applyButton.Bounds = New Rectangle(formWidth - 231, 185, 70, 21)
            yesButton.Bounds = New Rectangle(formWidth - 156, 185, 70, 21)
            noButton.Bounds = New Rectangle(formWidth - 81, 185, 70, 21)
            applyButtonClickHandler = applyButtonHandler
            AddHandler applyButton.Click, AddressOf applyButton_Click
            AddHandler itemList.MouseDoubleClick, AddressOf itemList_MouseDoubleClick
        Else
            ' Without an apply button, Yes sits 80 left of No, leaving a 10 gap.
            yesButton.Bounds = New Rectangle(formWidth - 161, 185, 70, 21)
            noButton.Bounds = New Rectangle(formWidth - 81, 185, 70, 21)
        End If

        Me.AcceptButton = yesButton
        Me.CancelButton = noButton

        Me.Controls.Add(mainPanel)
        ' Scaling must follow all bound assignments above; SetClientSize sizes the form around the
        ' panel, and its return value positions the panel.
        mainPanel.ScaleToFont()
        mainPanel.Location = MyBase.SetClientSize(mainPanel.Size)

        If MyBase.StartPosition = FormStartPosition.Manual Then
            ' Multi-choice dialogs open near the mouse pointer, offset up and left, kept within
            ' bounds by SetBoundedLocation.
            Form.SetBoundedLocation(Me, New Point(Control.MousePosition.X - 150, Control.MousePosition.Y - 100), True)
        End If

        ' Sets the list to seven rows plus two.
        itemList.Height = (7 * itemList.ItemHeight) + 2
        mainPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        ' Defaults to Cancel so a close without any button click reports Cancel.
        MyBase.DialogResult = DialogResult.Cancel

        ' In this file only GetDialog turns OwnerDraw on, so the custom row drawing applies to
        ' dialogs built there.
        AddHandler itemList.DrawItem, AddressOf itemList_DrawItem
        AddHandler yesButton.Click, AddressOf yesButton_Click
        AddHandler noButton.Click, AddressOf noButton_Click
    End Sub

#End Region ' Constructors

    ''' <summary>
    ''' When the user closes the dialog, the owner window is reactivated.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
        If Me.Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
            Me.Owner.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Lets callers of GetDialog read the chosen row after showing the dialog themselves.
    ''' </summary>
    Public ReadOnly Property SelectedIndex() As Integer
        Get
            Return itemList.SelectedIndex
        End Get
    End Property

    Private Sub SetFont(ByVal font As Font)
        If font IsNot Nothing Then
            itemList.Font = font
        End If
    End Sub

    ''' <summary>
    ''' Returns the plain DialogResult; no checkbox text is passed, so the checkbox is hidden.
    ''' </summary>
    Public Shared Function Prompt(ByVal owner As Form, ByVal header As String, ByVal userPrompt As String, ByVal items As String(), ByVal formWidth As Integer, ByVal yesPrompt As String, ByVal noPrompt As String, Optional ByVal customButtons As Boolean = False) As DialogResult
        Return CType(Prompt(owner, header, userPrompt, items, Nothing, False, formWidth, yesPrompt, noPrompt, Nothing, False, Nothing, False, customButtons), DialogResult)
    End Function

    ''' <summary>
    ''' Builds but does not show the dialog; the caller shows it and disposes of it.
    ''' </summary>
    Public Shared Function GetDialog(ByVal header As String, ByVal userPrompt As String, ByVal items As String(), ByVal formWidth As Integer, ByVal yesPrompt As String, ByVal noPrompt As String, ByVal applyButtonHandler As CancelEventHandler) As ConfirmationListDialog
        Dim dialog As New ConfirmationListDialog(formWidth, False, False, applyButtonHandler)

        dialog.ActiveControl = dialog.itemList
        dialog.Text = header
        dialog.userPrompt.Text = userPrompt
        dialog.itemList.OwnerDraw = True
        dialog.itemList.SelectionMode = SelectionMode.One
        dialog.itemList.AddItems(items)
        dialog.yesButton.Text = yesPrompt
        dialog.noButton.Text = noPrompt
        dialog.DialogResult = DialogResult.Cancel
        dialog.SetFont(Fonts.Default)
        ' Adds nine rows, taking the list from seven to sixteen rows; form, panel and the three
        ' buttons shift by the same amount to keep the layout.
        Dim addHeight As Integer = dialog.itemList.ItemHeight * 9

        dialog.Height += addHeight
        dialog.mainPanel.Height += addHeight
        dialog.itemList.Height += addHeight
        dialog.applyButton.Top += addHeight
        dialog.noButton.Top += addHeight
        dialog.yesButton.Top += addHeight

        ' Preselects the first row so Yes/apply always has a selection to act on.
        dialog.itemList.SelectedIndex = 0
        dialog.dontAskNextTime.Visible = False
        Return dialog
    End Function

    ''' <summary>
    ''' extraWidth is negated so the constructor's non-positive branch yields 390 plus extraWidth.
    ''' showPrompt is only ever cleared, when the checkbox is ticked, and never set back to True.
    ''' </summary>
    Public Shared Function Prompt(ByVal owner As Form, ByVal userPrompt As String, ByVal items As String(), ByVal showPromptText As String, ByRef showPrompt As Boolean, Optional ByVal extraWidth As Integer = 0) As DialogResult
        Return CType(Prompt(owner, Nothing, userPrompt, items, showPromptText, showPrompt, -extraWidth, Localisation.GetTranslation("Main.btn.Yes", "Yes"), Localisation.GetTranslation("Main.btn.No", "No"), Nothing, False, Nothing, False, False), DialogResult)
    End Function

    ''' <summary>
    ''' If returnSelectedIndex is False the DialogResult is returned as an Integer. Otherwise the
    ''' result is the selected row on Yes, -2 if the apply handler ran without a final Yes, and -1
    ''' otherwise.
    ''' </summary>
    Private Shared Function Prompt(ByVal owner As Form, ByVal header As String, ByVal userPrompt As String, ByVal items As String(), ByVal showPromptText As String, ByRef showPrompt As Boolean, ByVal formWidth As Integer, ByVal yesPrompt As String, ByVal noPrompt As String, ByVal font As Font, ByVal returnSelectedIndex As Boolean, ByVal applyButtonHandler As CancelEventHandler, ByVal multiChoice As Boolean, ByVal customButtons As Boolean) As Integer
        Using cd As New ConfirmationListDialog(formWidth, multiChoice, customButtons, applyButtonHandler)
            cd.Owner = owner
            If header IsNot Nothing Then
                cd.Text = header
            End If
            cd.userPrompt.Text = userPrompt
            cd.itemList.CheckBoxes = multiChoice
            cd.itemList.AddItems(items)
            cd.yesButton.Text = yesPrompt
            cd.noButton.Text = noPrompt
            If customButtons Then
                cd.yesButton.Font = Fonts.Small
                ' Each custom button is sized to its text plus a scaled 10px. No is right-aligned
                ' to the list's right edge and Yes sits a scaled 10px to its left.
                cd.yesButton.Width = TextRenderer.MeasureText(cd.yesButton.Text, Fonts.Small).Width + Display.DpiScaledPx(10)
                cd.noButton.Font = Fonts.Small
                cd.noButton.Width = TextRenderer.MeasureText(cd.noButton.Text, Fonts.Small).Width + Display.DpiScaledPx(10)
                cd.noButton.Left = cd.itemList.Right - cd.noButton.Width
                cd.yesButton.Left = cd.noButton.Left - Display.DpiScaledPx(10) - cd.yesButton.Width
            End If
            cd.DialogResult = DialogResult.Cancel
            If font IsNot Nothing Then
                cd.SetFont(font)
            End If
            ' With an apply handler the first row is preselected, so applying never sees no
            ' selection.
            If applyButtonHandler IsNot Nothing Then
                cd.itemList.SelectedIndex = 0
            End If
            If String.IsNullOrEmpty(showPromptText) Then
                cd.dontAskNextTime.Visible = False
            Else
                cd.dontAskNextTime.Text = showPromptText
            End If
            ' Blocks until the dialog closes; checkbox and selection are read afterwards but
            ' before Using disposes the dialog.
            Dim result As DialogResult = cd.ShowDialog(owner)
            If owner IsNot Nothing Then
                owner.Update()
            End If
            If cd.dontAskNextTime.Checked Then
                showPrompt = False
            End If
            If Not returnSelectedIndex Then
                Return CInt(result)
            End If

            If result = DialogResult.Yes Then
                Return cd.itemList.SelectedIndex
            End If
            If cd.ApplyButtonClicked Then
                Return -2
            End If
            Return -1
        End Using
    End Function

    Private Sub itemList_DrawItem(ByVal sender As Object, ByVal e As ListViewDrawItemEventArgs)
        Dim li As ListView.ListViewItem = itemList(e.ItemIndex)
        Dim rowText As String = li(0).Text

        ' A row starting with "-" is drawn as a section separator in default row colours: a line
        ' across mid-height with the rest of the text in bold, so "-Recent" shows "Recent".
        If rowText.StartsWith("-", StringComparison.Ordinal) Then
            itemList.RowColors.Default.FillRectangle(e.Graphics, e.Bounds)
            Dim gridlineColor As Color = itemList.RowColors.Default(0.35)
            Using linePen As New Pen(gridlineColor)
                e.Graphics.DrawLine(linePen, 3, e.Bounds.Y + (e.Bounds.Height \ 2), e.Bounds.Width - 6, e.Bounds.Y + (e.Bounds.Height \ 2))
            End Using

            TextRenderer.DrawText(e.Graphics, rowText.Substring(1), Fonts.Bold, New Point(6, e.Bounds.Y), gridlineColor, itemList.RowColors.Default.BackColor, TextFormatFlags.HidePrefix Or TextFormatFlags.LeftAndRightPadding)
        Else
            e.Colors.FillRectangle(e.Graphics, e.Bounds)
            Dim textLocation As Point = e.Bounds.Location
            ' Rows starting with a digit are drawn from x 6 with two leading spaces, indenting
            ' them consistently.
            If Char.IsDigit(rowText(0)) Then
                textLocation.X = 6
                rowText = "  " & rowText
            End If
            TextRenderer.DrawText(e.Graphics, rowText, Fonts.Default, textLocation, e.Colors.ForeColor, TextFormatFlags.HidePrefix Or TextFormatFlags.LeftAndRightPadding)
        End If
    End Sub

#Region "Event handlers"

    ''' <summary>
    ''' Double-clicking a row applies it like the apply button, ignoring any Cancel request. No is
    ''' relabelled Close because the change has already been applied.
    ''' </summary>
    Private Sub itemList_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        Me.ApplyButtonClicked = True
        Dim cancelArgs As New CancelEventArgs()
        applyButtonClickHandler.Invoke(Me, cancelArgs)
        noButton.Text = Localisation.CloseValue
    End Sub

    Private Sub applyButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.ApplyButtonClicked = True
        Dim cancelArgs As New CancelEventArgs()
        applyButtonClickHandler.Invoke(Me, cancelArgs)
        noButton.Text = Localisation.CloseValue
    End Sub

    ''' <summary>
    ''' With an apply handler, Yes first applies the change; if the handler sets Cancel,
    ''' DialogResult becomes None and the dialog stays open.
    ''' </summary>
    Private Sub yesButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If applyButtonClickHandler IsNot Nothing Then
            Me.ApplyButtonClicked = True
            Dim cancelArgs As New CancelEventArgs()
            applyButtonClickHandler.Invoke(Me, cancelArgs)
            If cancelArgs.Cancel Then
                DialogResult = DialogResult.None
                Return
            End If
        End If
        DialogResult = DialogResult.Yes
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reports No rather than the Cancel configured in the constructor, so callers can tell an
    ''' explicit No from closing the window.
    ''' </summary>
    Private Sub noButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        MyBase.DialogResult = DialogResult.No
        noButton.DialogResult = DialogResult.No
        Me.Close()
    End Sub

#End Region ' Event handlers
End Class
End Namespace
