' Base form for dialogs driven by a presenter control. On closing it lets the presenter settle
' unsaved changes and turns the WinForms DialogResult into a DialogOutcome kept in Result. It then
' brings the owner back to the front. ShowModal returns that Result after ShowDialog ends, and the
' window position is saved under headerPropertyName whenever the form moves.
Imports System.ComponentModel

Friend Class DialogFormBase
    Inherits FormBase

    Public Result As DialogOutcome
    Protected ReadOnly _presenter As ThemedUserControl
    Protected ReadOnly headerPropertyName As String
    Private ReadOnly _focusFilter As WebBrowserFocusFilter

    Protected Overridable Sub OnInitialize()
    End Sub

    ''' <summary>
    ''' Closing during a Windows shutdown skips the prompt and owner activation and leaves Result
    ''' Undefined.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If (e.CloseReason = CloseReason.WindowsShutDown) Then
            Me.Result = DialogOutcome.Undefined
            Return
        End If

        ' DirectCast needs AcceptButton to be a MessageButton or Nothing; a disabled accept button
        ' means pending changes are not prompted about.
        Dim button As MessageButton = DirectCast(Me.AcceptButton, MessageButton)

        If (Me._presenter.HasChanges() AndAlso (button Is Nothing OrElse button.EnabledFlag)) Then
            ' The presenter's answer decides the close: Cancel keeps the form open, while other
            ' answers go through ApplyDialogResult.
            Dim dialogResult As DialogResult = Me._presenter.__n79fefe052b20f4ce3f24c79c(Me.DialogResult)

            If (dialogResult = DialogResult.Cancel) Then
                e.Cancel = True
            Else
                Me.ApplyDialogResult(dialogResult)
            End If
        Else
            ' Without pending changes only OK and Yes count as success; Cancel, No and the rest
            ' map to Undefined.
            Select Case Me.DialogResult
                Case DialogResult.OK
                    Me.Result = DialogOutcome.OK
                Case DialogResult.Yes
                    Me.Result = DialogOutcome.Yes
                Case Else
                    Me.Result = DialogOutcome.Undefined
            End Select
        End If

        If (Not e.Cancel AndAlso Me.Owner IsNot Nothing) Then
            Try
                ' Failures to activate the owner are ignored, so closing still completes.
                Me.Owner.Activate()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Yes becomes OK on both properties and No becomes Cancel with Undefined; any other value
    ''' leaves both unchanged.
    ''' </summary>
    Protected Overridable Sub ApplyDialogResult(ByVal dialogResult As DialogResult)
        Select Case dialogResult
            Case DialogResult.Yes
                Me.Result = DialogOutcome.OK
                Me.DialogResult = DialogResult.OK
            Case DialogResult.No
                Me.Result = DialogOutcome.Undefined
                Me.DialogResult = DialogResult.Cancel
        End Select
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Position is stored only once a handle exists, a key is set and the form is not
        ' minimized, so minimized coordinates are never saved.
        If (Me.IsHandleCreated AndAlso Me.headerPropertyName IsNot Nothing AndAlso Me.WindowState <> FormWindowState.Minimized) Then
            DialogStateStore.SetState(Of Rectangle)(Me.headerPropertyName, Me.amne())
        End If
    End Sub

    Public Sub ShowForm()
        MyBase.Show()
    End Sub

    Public Sub ShowForm(ByVal owner As IWin32Window)
        Me.Show(owner)
        Me._presenter.__ndef1659a33fcc29f747628c3()
    End Sub

    ''' <summary>
    ''' Result is filled by OnFormClosing while the dialog closes, so it is read after ShowDialog
    ''' returns.
    ''' </summary>
    Public Function ShowModal(ByVal owner As IWin32Window) As DialogOutcome
        Me.ShowDialog(owner)
        Return Me.Result
    End Function

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        Me._presenter.__ndef1659a33fcc29f747628c3()
    End Sub

    ''' <summary>
    ''' The close is cancelled unless TryCloseForm returns True, which the base version never does.
    ''' </summary>
    Private Sub OnClosedForm(ByVal e As CancelEventArgs)
        e.Cancel = Not Me.TryCloseForm()
    End Sub

    Protected Overridable Function TryCloseForm() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Setting DialogResult before Close lets OnFormClosing map it into Result.
    ''' </summary>
    Private Sub HideForm(ByVal result As DialogResult)
        Me.DialogResult = result
        Me.Close()
    End Sub

End Class
