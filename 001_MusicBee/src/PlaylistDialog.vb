' Hosts a LibraryBrowser in a form and answers IQueryHandler queries by forwarding them to the
' browser, while ExecuteCommand does nothing. The form's bounds are saved under "NPA.Bounds" in
' DialogStateStore when it moves, unless minimized, and in ApplyBounds once the handle exists. The
' keep-open checkbox feeds both browser.acib and the assistant settings. browser_ActionCompleted
' uses the checkbox state to decide whether the form closes after an action.
Partial Friend NotInheritable Class PlaylistDialog
    Inherits FormBase
    Implements IQueryHandler

    Private ReadOnly browser As LibraryBrowser
    Private ReadOnly focusFilter As WebBrowserFocusFilter
    Private ReadOnly keepOpenCheckBox As CheckBoxControl2
    Private ReadOnly closedCallback As MethodInvoker

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        ' The callback is optional and runs after the base close handling.
        If closedCallback IsNot Nothing Then
            closedCallback.Invoke()
        End If
    End Sub

    Public Function TryGetSelectedTracks(ByVal type As ContentType, ByRef source As IGridSource, ByRef key As ViewKey, ByRef files As IndexedList(Of MediaFile)) As Boolean Implements IQueryHandler.__n16fd492eeda5931851d0b96d
        Return browser.TryGetSelectedTracks(type, source, key, files)
    End Function

    Public Function GetTrackIndices(ByVal mode As InsertMode) As Integer() Implements IQueryHandler.__ndde4d2edf9048d0900358b17
        Return browser.GetTrackIndices(mode)
    End Function

    ''' <summary>
    ''' The body is empty, so commands routed to this handler have no effect.
    ''' </summary>
    Public Sub ExecuteCommand(ByVal command As MusicBee.ApplicationCommand, ByVal parameter As Object, Optional ByVal files As IndexedList(Of MediaFile) = Nothing) Implements IQueryHandler.ExecuteCommand
    End Sub

    Public Function GetLayout() As Integer()
        Return browser.GetSelectedSourceIndices()
    End Function

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Skipping the minimized state keeps the saved bounds from being overwritten by the
        ' minimized window's position.
        If WindowState <> FormWindowState.Minimized Then
            DialogStateStore.SetState(Of Rectangle)("NPA.Bounds", amne())
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        browser.ResetToDefault()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim bounds As Rectangle = amna()
        ' Fills the area below the browser; with bounds top 0 and height 500 and BottomEdge 420,
        ' the rectangle starts at y 420 with height 500 - 420 = 80.
        BarImageRenderer.Shell.xtk.RenderHelper.gzj(e.Graphics, New Rectangle(bounds.X, browser.BottomEdge, bounds.Width, bounds.Height - (browser.BottomEdge - bounds.Top)))
    End Sub

    Protected Overrides Sub ApplyBounds(ByVal oldBounds As Rectangle, ByVal newBounds As Rectangle)
        ' Before the handle exists nothing is saved or redrawn.
        If Me.IsHandleCreated Then
            uhe()
            DialogStateStore.SetState(Of Rectangle)("NPA.Bounds", amne())
            Me.Invalidate()
        End If
    End Sub

    Public Overrides ReadOnly Property Focused As Boolean
        Get
            Return browser.Focused
        End Get
    End Property

    Private Sub keepOpenCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        browser.acib = keepOpenCheckBox.Checked
        ' The setting stores the inverse of the checkbox, so checking it writes False to KeepOpen.
        SettingsHub.NowPlayingAssistantSettings.KeepOpen = Not keepOpenCheckBox.Checked
    End Sub

    Private Sub browser_ActionCompleted(ByVal sender As Object, ByVal success As Boolean)
        ' The form closes when the checkbox is checked or the action failed, and stays open only
        ' after a success with it unchecked.
        If keepOpenCheckBox.Checked OrElse Not success Then
            Close()
        End If
    End Sub

End Class
