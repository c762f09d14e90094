' Lets the user set up automatic shutdown: which action to take, what triggers it, a period in
' minutes, and an optional volume fade. The constructor loads the stored shutdown settings into
' the controls. SdwControlsChanged and the fade checkbox handlers keep the minute fields in step
' with the trigger. okBtn_Click writes the values back and arms the shutdown through
' Program.AutoShutdown, while Cancel disarms one that is already active.
Partial Friend NotInheritable Class AutoShutdownDialog

    Public Sub New(ByVal owner As AutoShutdownForm)
        ' Layout stays suspended until the end of the constructor, so the translated text,
        ' resizing and control moves are laid out once at ResumeLayout.
        Me.SuspendLayout()
        Me.InitializeComponent()

        Localiser.ApplyTranslations("AutoSD", Me.Controls)
        Me.ResizeAndTheme()

        ' List order matters, because okBtn_Click turns the combo value minus one back into
        ' ShutdownMode.
        Me._doccbx.slu(New String() {Localiser.GetText("AutoSD.msg.stpl", "stop playback"), Localiser.GetText("AutoSD.msg.slco", "sleep computer"), Localiser.GetText("AutoSD.msg.tuofco", "turn off computer"), Localiser.GetText("AutoSD.msg.closeMb", "close MusicBee")})
        ' List order matters, because the value is stored directly as ShutdownTrigger and every
        ' handler here treats value 1 as elapsed minutes.
        Me._triggerCombo.slu(New String() {Localiser.GetText("AutoSD.msg.enofpl", "end of playlist"), Localiser.GetText("AutoSD.msg.elmi", "elapsed minutes"), Localiser.GetText("AutoSD.msg.enoftrk", "end of track")})
        Me._dot.Text = Localiser.GetText("AutoSD.msg.@", "@")
        ' Places the fade checkbox so its right edge meets the left edge of the fade-minutes
        ' field.
        Me._fvcbx.LeftEdge = Me._elmiudn.LeftEdge - Me._fvcbx.ItemWidth
        Me.cancelBtn.Text = If(AppSettings2.ShutdownSettings.ShutdownActive, Localiser.agbs, Localiser.agbr)

        Me._triggerCombo.skk(AddressOf SdwControlsChanged)
        AddHandler Me.okBtn.Click, AddressOf okBtn_Click
        AddHandler Me.cancelBtn.Click, AddressOf cancelBtn_Click

        ' The stored mode is one below the combo value, and okBtn_Click subtracts the one again.
        Me._doccbx.aoie = CInt(AppSettings2.ShutdownSettings.ShutdownMode) + 1
        ' A stored trigger outside 0 to 2 falls back to the first entry.
        If (CInt(AppSettings2.ShutdownSettings.ShutdownTrigger) < 0 OrElse CInt(AppSettings2.ShutdownSettings.ShutdownTrigger) > 2) Then
            Me._triggerCombo.aoie = 0
        Else
            Me._triggerCombo.aoie = CInt(AppSettings2.ShutdownSettings.ShutdownTrigger)
        End If

        ' Periods under a minute show the default of 15; otherwise whole minutes are shown, e.g.
        ' 150000 ms becomes 2 after integer division.
        If (AppSettings2.ShutdownSettings.ShutdownPeriod.Milliseconds < 60000) Then
            Me._elmitb.Text = "15"
        Else
            Me._elmitb.Text = (AppSettings2.ShutdownSettings.ShutdownPeriod.Milliseconds \ 60000).ToString()
        End If

        Me._fvcbx.AddCheckedChanged(AddressOf FvcbChanged)
        AddHandler Me._fvcbx.Click, AddressOf FvcbInvalidEvent

        ' The fade minutes are only shown when a positive fade start is stored and the trigger is
        ' elapsed minutes; otherwise the box starts unchecked and the field empty.
        If (AppSettings2.ShutdownSettings.ShutdownFadeStart <= 0 OrElse Me._triggerCombo.aoie <> 1) Then
            Me._fvcbx.Checked = False
            Me._elmiudn.Text = ""
        Else
            Me._fvcbx.Checked = True
            Me._elmiudn.EnabledFlag = True
            Me._elmiudn.Text = (AppSettings2.ShutdownSettings.ShutdownFadeStart._milliseconds \ 60000).ToString()
        End If

        Me.okBtn.ApplyButtonType(ArrangeMode.Ok)
        Me.cancelBtn.ApplyButtonType(ArrangeMode.Cancel)

        Me.ResumeLayout()
        ' Enter and Esc on the owning form now act through these buttons.
        owner.CancelButton = Me.cancelBtn
        owner.AcceptButton = Me.okBtn
    End Sub

    ''' <summary>
    ''' Only the elapsed-minutes trigger enables the minute fields and restores the stored fade
    ''' minutes and checkbox state; any other trigger clears them.
    ''' </summary>
    Private Sub SdwControlsChanged(ByVal sender As [Object], ByVal e As EventArgs)
        Me._elmitb.SetEnabled(Me._triggerCombo.aoie = 1)
        Me._elmilbl.SetEnabled(Me._triggerCombo.aoie = 1)

        If (Me._triggerCombo.aoie = 1) Then
            Me._elmiudn.Text = (AppSettings2.ShutdownSettings.ShutdownFadeStart._milliseconds \ 60000).ToString()
            Me._fvcbx.Checked = AppSettings2.ShutdownSettings.ShutdownFadeStart > CType(0, PlaybackTime)
        Else
            Me._elmiudn.Text = ""
            Me._fvcbx.Checked = False
        End If
    End Sub

    Private Sub FvcbChanged(ByVal sender As [Object], ByVal e As EventArgs)
        Me._elmiudn.EnabledFlag = Me._fvcbx.Checked
    End Sub

    ''' <summary>
    ''' Clicking the box under any other trigger forces it back to unchecked and tells the user why.
    ''' </summary>
    Private Sub FvcbInvalidEvent(ByVal sender As [Object], ByVal e As EventArgs)

        If (Me._triggerCombo.aoie <> 1) Then
            Me._fvcbx.Checked = False
            MessageDialog.ShowInformation(Localiser.GetText("AutoSD.msg.Fvisaw", "Fade volume is only available when the @ shutdown trigger is set to ""elapsed minutes"""))
        End If
    End Sub

    Private Sub okBtn_Click(ByVal sender As [Object], ByVal e As EventArgs)

        AppSettings2.ShutdownSettings.ShutdownMode = CType((Me._doccbx.aoie - 1), bog)
        AppSettings2.ShutdownSettings.ShutdownTrigger = CType(Me._triggerCombo.aoie, com)
        Dim num As Int32
        ' Text that is not a number, or is negative, counts as 0 minutes; minutes then become
        ' milliseconds, e.g. 15 gives 900000.
        If (Not Int32.TryParse(Me._elmitb.Text, num) OrElse (num < 0)) Then
            num = 0
        End If

        num *= 60000
        AppSettings2.ShutdownSettings.ShutdownPeriod = CType(num, Duration)

        If (AppSettings2.ShutdownSettings.ShutdownTrigger <> com.ElapsedMinutes) Then

            AppSettings2.ShutdownSettings.ShutdownFadeStart._milliseconds = 0
        Else
            ' Unchecked, invalid or negative input stores 0; an entry of 0 stores 1000 ms, so the
            ' fade start stays positive and the box is checked again next time; e.g. 5 stores
            ' 300000.
            If (Not Me._fvcbx.Checked OrElse Not Int32.TryParse(Me._elmiudn.Text, num) OrElse (num < 0)) Then
                num = 0
            ElseIf (num = 0) Then
                num = 1000
            Else
                num *= 60000
            End If

            AppSettings2.ShutdownSettings.ShutdownFadeStart._milliseconds = num
        End If

        Program.AutoShutdown.SetAutoShutdown(True)
        Me.RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub cancelBtn_Click(ByVal sender As [Object], ByVal e As EventArgs)

        ' Cancel disarms an active shutdown; otherwise it only closes the dialog.
        If (AppSettings2.ShutdownSettings.ShutdownActive) Then
            Program.AutoShutdown.SetAutoShutdown(False)
        End If

        Me.RaiseDialogResult(DialogResult.Cancel)
    End Sub

End Class
