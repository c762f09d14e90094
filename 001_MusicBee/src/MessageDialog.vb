''' <summary>
''' Builds and shows a modal message box or a two-option choice dialog on a fresh form instance,
''' then reports which button or option was picked. Every public helper routes through
''' ShowCustomMessageBox or ShowChoiceWithRemember. These relabel, move and enable the form's
''' buttons and checkbox, size the message area, run ShowDialog and dispose the form. The click
''' handlers set DialogResult and close the form, PaintText keeps iSelected in step with the
''' highlighted option, and PaintBack draws the icon and the wrapped message inside mRect. A ByRef
''' remember flag lets callers skip the dialog entirely once the user has ticked the checkbox.
''' </summary>
Friend NotInheritable Class MessageDialog
    Inherits FormBase

    Protected ReadOnly ContentPanel As ScrollHost
    Private mBitmap As Bitmap
    Private iBottomspace As Integer
    Private msg As String
    Private mRect As Rectangle
    Protected ReadOnly ButtonPanel As ScrollHost
    Protected ReadOnly FirstOption As CheckBoxControl
    Protected ReadOnly SecondOption As CheckBoxControl
    Private ReadOnly bOK As MessageButton
    Private ReadOnly bNo As MessageButton
    Private ReadOnly bCancel As MessageButton
    Protected ReadOnly RememberCheckBox As CheckBoxControl2
    Private iSelectedStart As Integer
    Private iSelected As Integer
    Public Shared ReadOnly RememberPrompt As String = Localiser.GetText("Main.msg.ctsntwa", "choose the same next time without asking")
    ''' <summary>
    ''' Created once when the class loads and shared by every dialog, scaled to 32×32 for the
    ''' current display.
    ''' </summary>
    Private Shared ReadOnly ErrorIcon As Bitmap = ImageLoader.CreateBitmap(SystemIcons.Exclamation, DisplayScale.ScaleSize(32, 32))
    Private Shared ReadOnly InfoIcon As Bitmap = ImageLoader.CreateBitmap(SystemIcons.Information, DisplayScale.ScaleSize(32, 32))
    Private Shared ReadOnly QuestionIcon As Bitmap = ImageLoader.CreateBitmap(SystemIcons.Question, DisplayScale.ScaleSize(32, 32))
#Region "Functions"
    Private Shared ReadOnly sError As String = Localiser.GetText("Main.msg.Error", "Error")
    Public Shared ReadOnly InformationTitle As String = Localiser.GetText("Main.msg.Information", "Information")
    Public Shared ReadOnly ConfirmationTitle As String = Localiser.GetText("Main.msg.Confirmation", "Confirmation")
    Public Shared Sub ShowError(ByVal sMessage As String)
        ' Passing a literal True for remember means the error box is always shown; the default of
        ' Yes gives focus to bOK.
        ShowCustomMessageBox(Program.GetActiveForm(), sError, MessageBoxIcon.Exclamation, sMessage, MessageBoxButtons.OK, DialogResult.Yes, Nothing, True)
    End Sub
    Public Shared Sub ShowInformation(ByVal sMessage As String)
        ShowCustomMessageBox(Program.GetActiveForm(), InformationTitle, MessageBoxIcon.Information, sMessage, MessageBoxButtons.OK, DialogResult.Yes, Nothing, True)
    End Sub
    Public Shared Function ShowConfirmation(ByVal iconType As MessageBoxIcon, ByVal sMessage As String, ByVal button As MessageBoxButtons, ByVal [default] As DialogResult) As DialogResult
        Return ShowCustomMessageBox(Program.GetActiveForm(), ConfirmationTitle, iconType, sMessage, button, [default], Nothing, True)
    End Function
    Public Shared Function ShowConfirmationWithOption(ByVal iconType As MessageBoxIcon, ByVal sMessage As String, ByVal button As MessageBoxButtons, ByVal [default] As DialogResult, ByVal sTextRememberThisChoice As String, ByRef remember As Boolean) As DialogResult
        ' An OK-only box gets the Information title; any other button set gets the Confirmation
        ' title.
        Return ShowCustomMessageBox(Program.GetActiveForm(), If(button = MessageBoxButtons.OK, InformationTitle, ConfirmationTitle), iconType, sMessage, button, [default], sTextRememberThisChoice, remember)
    End Function
    Public Shared Function ShowMessageBox(ByVal sTitle As String, ByVal iconType As MessageBoxIcon, ByVal sMessage As String, ByVal button As MessageBoxButtons, ByVal [default] As DialogResult) As DialogResult
        Return ShowCustomMessageBox(Program.GetActiveForm(), sTitle, iconType, sMessage, button, [default], Nothing, True)
    End Function
    Public Shared Function ShowCustomMessageBox(ByVal WindowInterface As Control, ByVal sTitle As String, ByVal iconType As MessageBoxIcon, ByVal sMessage As String, ByVal button As MessageBoxButtons, ByVal [default] As DialogResult, ByVal sTextRememberThisChoice As String, ByRef remember As Boolean) As DialogResult
        ' A remember value of True means "still ask"; False returns [default] at once without
        ' creating any form.
        If Not remember Then Return [default]
        Dim frm As New MessageDialog()
        Try
            Dim bOK As MessageButton = frm.bOK
            Dim bNo As MessageButton = frm.bNo
            Dim bCancel As MessageButton = frm.bCancel
            frm.Text = sTitle
            frm.msg = sMessage
            ' The form and both panels grow by 50, and each button shifts right by half of that,
            ' 25.
            frm.Width += 50
            frm.ContentPanel.ItemWidth += 50
            frm.ButtonPanel.ItemWidth += 50
            bOK.LeftEdge += 25
            bNo.LeftEdge += 25
            bCancel.LeftEdge += 25
            ' The checkbox is enabled only when a label is supplied; without one, the content
            ' panel is shortened by 30 further down.
            If Not sTextRememberThisChoice Is Nothing Then
                frm.RememberCheckBox.Text = sTextRememberThisChoice
                frm.RememberCheckBox.SetEnabled(True)
            End If
            Select Case button
                ' OKCancel and RetryCancel relabel bNo with the cancel text, so that button still
                ' returns DialogResult.No through bNo_Click.
                Case MessageBoxButtons.OKCancel
                    bOK.Text = Localiser.GetText("Main.btn.OK", "OK")
                    bNo.Text = Localiser.CancelText

                Case MessageBoxButtons.RetryCancel
                    bOK.Text = Localiser.GetText("Main.btn.Retry", "Retry")
                    bNo.Text = Localiser.CancelText

                Case MessageBoxButtons.YesNoCancel
                    ' All three buttons move left 42 to make room for bCancel, which is enabled
                    ' and also answers the Esc key.
                    bOK.LeftEdge -= 42
                    bNo.LeftEdge -= 42
                    bCancel.LeftEdge -= 42
                    bCancel.SetEnabled(True)
                    frm.CancelButton = bCancel
                Case MessageBoxButtons.OK
                    ' bNo is disabled and bOK moves right 42 to stand alone; both Enter and Esc
                    ' map to bOK, so the result is always Yes.
                    bNo.SetEnabled(False)
                    bOK.Text = Localiser.GetText("Main.btn.OK", "OK")
                    bOK.LeftEdge += 42
                    frm.CancelButton = bOK
                    frm.AcceptButton = bOK
            End Select
            ' Retry and Yes both focus bOK; values such as DialogResult.OK match no case and leave
            ' focus and AcceptButton as set above.
            Select Case [default]
                Case DialogResult.Retry, DialogResult.Yes
                    frm.ActiveControl = bOK
                    frm.AcceptButton = bOK
                Case DialogResult.No
                    frm.ActiveControl = bNo
                    frm.AcceptButton = bNo
                Case DialogResult.Cancel
                    frm.ActiveControl = bCancel
                    frm.AcceptButton = bCancel
            End Select
            frm.ButtonPanel.SetEnabled(False)
            Select Case iconType
                Case MessageBoxIcon.Question
                    frm.mBitmap = QuestionIcon
                Case MessageBoxIcon.Information
                    frm.mBitmap = InfoIcon
                ' Any icon other than Question or Information, including None, shows the
                ' exclamation icon.
                Case Else
                    frm.mBitmap = ErrorIcon
            End Select
            ' The buttons are lifted 32 here and pushed back down by iBaseHeight below, so their
            ' final offset is iBaseHeight minus 32.
            bOK.TopEdge -= 32
            bNo.TopEdge -= 32
            bCancel.TopEdge -= 32
            frm.RememberCheckBox.Position = New Point(14, 132)
            If sTextRememberThisChoice Is Nothing Then
                frm.ContentPanel.Height -= 30
            End If
            frm.ContentPanel.Recalculate()
            frm.mRect = DisplayScale.ScaleBounds(New Rectangle(60, 20, 342, 34))
            ' The base height is 0 on normal displays and a scaled 20 on large-scale displays.
            Dim iBaseHeight As Integer = DisplayScale.ScaleTable(If(Not DisplayScale.IsLargeScale(), 0, 20))
            Dim iExtra As Integer = 0
            If WindowInterface Is Nothing Then
                ' With no owner control there is no Graphics to measure with, so room for two
                ' extra lines is assumed.
                iExtra = DisplayScale.LineHeight * 2
            Else
                Using g = WindowInterface.CreateGraphics
                    ' Any wrapped text height beyond the 34-unit rectangle becomes iExtra, capped
                    ' at six lines. For example, with a LineHeight of 15 and a measured height of
                    ' 200, the overflow of 166 is cut to 90.
                    Dim sizeHeight As Integer = TextRenderHelper.MeasureText(g, sMessage, Fonts.BaseFont, frm.mRect.Size, TextFlags.None, TextTrimming.WordWrap).Height
                    If sizeHeight > frm.mRect.Height Then
                        iExtra = sizeHeight - frm.mRect.Height
                        If iExtra > DisplayScale.LineHeight * 6 Then iExtra = DisplayScale.LineHeight * 6 ' to prevent dialog without buttons
                    End If
                End Using
            End If
            ' Integer 30% of the extra height lowers the icon in PaintBack, so that iExtra 90
            ' gives 27.
            frm.iBottomspace = iExtra * 3 \ 10
            iBaseHeight += iExtra
            frm.mRect.Height += iExtra
            ' The checkbox, the buttons and the panel bottom all move down by the same amount,
            ' which keeps their spacing.
            frm.RememberCheckBox.TopEdge += iBaseHeight
            bOK.TopEdge += iBaseHeight
            bNo.TopEdge += iBaseHeight
            bCancel.TopEdge += iBaseHeight
            frm.ContentPanel.Height += iBaseHeight
            frm.ContentPanel.Position = frm.xMargin(frm.ContentPanel.Dimensions)
            ' Preset to Cancel so that closing through the window frame, without clicking a
            ' button, reports Cancel.
            frm.DialogResult = DialogResult.Cancel
            frm.iSelected = CInt([default])
            If WindowInterface Is Nothing Then
                ' An unowned dialog is centred on screen, and its handle must exist before it can
                ' be forced to the foreground.
                frm.StartPosition = FormStartPosition.CenterScreen
                frm.CreateControl()
                FileServices.ForceForegroundWindow(frm.Handle)
            End If
            frm.ShowDialog(WindowInterface)
            ' A -1 in iSelected returns Cancel and leaves remember untouched.
            If frm.iSelected = -1 Then Return DialogResult.Cancel
            ' A ticked box is stored as remember False, which makes the next call return [default]
            ' at its first line.
            remember = Not frm.RememberCheckBox.Checked
            Return frm.DialogResult
        Finally
            ' Runs on every exit path, including the early Returns inside the Try.
            If Not frm Is Nothing Then frm.Dispose()
        End Try
    End Function
    'REMEMBER THIS CHOICE DIALOG
    Public Shared Function ShowChoice(ByVal msg As String, ByVal buttonTitle As IList(Of String), ByVal selection As Integer) As Integer
        ' Never mode shows no checkbox, and the literal True makes the dialog always appear.
        Return ShowChoiceWithRemember(msg, buttonTitle, selection, RememberMode.Never, True)
    End Function
    Public Shared Function ShowChoiceWithRemember(ByVal msg As String, ByVal buttonTitle As IList(Of String), ByVal selection As Integer, ByVal showRemember As RememberMode, ByRef remember As Boolean) As Integer
        ' Only DoNotAskAgain skips the dialog; RememberChoice always shows it and uses remember as
        ' the box's starting state.
        If showRemember = RememberMode.DoNotAskAgain AndAlso Not remember Then Return selection
        Using frm As New MessageDialog
            frm.msg = msg
            ' The message area moves up 10 and is fixed at two lines high; unlike the message box,
            ' no text measuring is done here.
            frm.mRect.Y -= DisplayScale.ScaleVertical(10)
            frm.mRect.Height = DisplayScale.LineHeight * 2
            If showRemember <> RememberMode.Never Then
                frm.bOK.LeftEdge = 254
                frm.bNo.LeftEdge = 334
                Select Case showRemember
                    Case RememberMode.RememberChoice
                        frm.RememberCheckBox.Text = Localiser.GetText("Main.msg.RemTCh", "remember this choice")
                        frm.RememberCheckBox.Checked = remember
                    Case RememberMode.DoNotAskAgain
                        frm.RememberCheckBox.Text = Localiser.GetText("Main.msg.dnaa", "do not ask again")
                End Select
                frm.RememberCheckBox.SetEnabled(True)
            End If
            ' PaintText compares each option's Tag with this value to switch that option between
            ' bold and base font.
            frm.iSelectedStart = 1
            ' buttonTitle needs at least two entries; the second label gets trailing spaces
            ' appended.
            frm.FirstOption.Text = buttonTitle(0)
            frm.SecondOption.Text = buttonTitle(1) & "    "
            ' A selection of 1 preselects the second option, and any other value, including
            ' out-of-range ones, preselects the first.
            Select Case selection
                Case 1
                    frm.ActiveControl = frm.SecondOption
                    frm.SecondOption.Selected = True
                Case Else
                    frm.ActiveControl = frm.FirstOption
                    frm.FirstOption.Selected = True
            End Select
            frm.ContentPanel.Recalculate()
            frm.ContentPanel.Position = frm.xMargin(frm.ContentPanel.Dimensions)
            frm.AcceptButton = frm.bOK
            frm.DialogResult = DialogResult.Cancel
            ' Seeded with the caller's value; PaintText and OnButtonClick overwrite it with the
            ' Tag of the option chosen.
            frm.iSelected = selection
            ' Anything but Yes, whether the frame's close (preset Cancel) or bNo (No), returns -1
            ' and leaves remember unchanged.
            If frm.ShowDialog(Program.GetActiveForm()) <> DialogResult.Yes Then Return -1
            remember = frm.RememberCheckBox.Checked
            ' In DoNotAskAgain mode a ticked box becomes remember False, so the next call returns
            ' selection without showing the dialog.
            If showRemember = RememberMode.DoNotAskAgain Then remember = Not remember
            Return frm.iSelected
        End Using
    End Function
#End Region
#Region "Graphics"
    Private Sub PaintBack(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The icon sits at a scaled (12, 24) plus iBottomspace. The message uses the shell's
        ' message colour, or the renderer's default text colour when that colour is empty.
        If Not mBitmap Is Nothing Then e.Graphics.DrawImage(mBitmap, DisplayScale.ScaleOffset(New Point(12, 24 + iBottomspace)))
        TextRenderHelper.DrawText(e.Graphics, msg, Fonts.BaseFont, If(BarImageRenderer.Shell.MessageTextColor.IsEmpty, BarImageRenderer.Shell.Defaults.RenderHelper.TextColor, BarImageRenderer.Shell.MessageTextColor), mRect, ContentAlignment.MiddleLeft, TextFlags.None, TextTrimming.WordWrap)
    End Sub
    'REMEMBER THIS CHOICE DIALOG: paint selected button with bold font.
    Private Sub PaintText(ByVal sender As Object, ByVal e As EventArgs)
        Dim cControl As CheckBoxControl = CType(sender, CheckBoxControl)
        ' The Tag must hold a boxed Integer, or DirectCast throws.
        Dim iControl As Integer = DirectCast(cControl.Tag, Integer)
        ' A selected control updates iSelected but turns bold only when its Tag equals
        ' iSelectedStart. Deselecting that same control restores the base font, and other controls
        ' keep their current font.
        If cControl.Selected Then
            iSelected = iControl
            If iSelected = iSelectedStart Then cControl.Font = Fonts.BoldFont
        Else
            If iControl = iSelectedStart Then cControl.Font = Fonts.BaseFont
        End If
        cControl.RefreshDisplay()
    End Sub
#End Region
    Private Sub OnButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim cControl As CheckBoxControl = CType(sender, CheckBoxControl)
        ' Records the clicked option's Tag and closes with Yes, the only result for which
        ' ShowChoiceWithRemember returns a choice.
        iSelected = DirectCast(cControl.Tag, Integer)
        DialogResult = DialogResult.Yes
        Me.Close()
    End Sub
    Private Sub bOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Yes is returned for every label bOK may carry, whether OK, Retry or Yes.
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub
    Private Sub bNo_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.DialogResult = DialogResult.No
        Me.Close()
    End Sub
    Private Sub bCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Gives the same result as closing the window, since the dialog presets Cancel before
        ' showing.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
