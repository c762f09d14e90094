''' <summary>
''' Puts a PanelLayoutOptions panel inside a vertically scrolling ScrollHost that is as wide as the
''' panel. Execute, HasChanges and SetDirty pass through to the panel, and Execute also hands the
''' panel's ShowSkinFocusRect flag to the editor. When the editor is first shown, the view scrolls
''' so the panel's GetPanelTop position sits 50 scaled units below the top, kept within the scroll
''' range. Resizing keeps the host in step with the panel, scrolling closes open combo drop-downs,
''' and panel changes raise InvokeDelegate when one is set.
''' </summary>
Friend NotInheritable Class PreviewScrollHost

    Private ReadOnly editorForm As TagEditorForm

    Friend Sub New(ByVal editor As TagEditorForm, ByVal width As Integer)
        Me.scrollHost = New ScrollHost()
        Me.editorForm = editor
        Me.layoutOptions = New PanelLayoutOptions(Me.scrollHost, width)
        ' Each wheel step scrolls the scaled line height multiplied by MouseWheelLines.
        Me.scrollHost.WheelScrollLines = DisplayScale.LineHeight * AppEnvironment.MouseWheelLines
        Me.scrollHost.ScrollBarsMode = ScrollBars.Vertical
        Me.scrollHost.Dimensions = New Size(Me.layoutOptions.Width, 150)
        Me.scrollHost.MarkSuppressed()
        Me.scrollHost.Controls.Add(Me.layoutOptions)
        Me.Controls.Add(Me.scrollHost)
        Me.ApplyTheme()
        AddHandler editor.Shown, Sub(ByVal sender As Object, ByVal e As EventArgs)
                                     ' Example: panel top 400 minus 50 gives 350; with host height
                                     ' 300 and panel height 500, 650 > 500 clamps it to 200. A
                                     ' panel shorter than the host ends at 0.
                                     Dim scroll As Integer = Me.layoutOptions.GetPanelTop() - DisplayScale.ScaleTable(50)
                                     If (scroll + Me.scrollHost.Height > Me.layoutOptions.Height) Then
                                         scroll = Me.layoutOptions.Height - Me.scrollHost.Height
                                     End If
                                     If (scroll < 0) Then
                                         scroll = 0
                                     End If
                                     Me.scrollHost.VerticalScrollPosition = scroll
                                 End Sub
        Me.layoutOptions.AddChangeHandler(New PanelLayoutOptions.ChangeHandler(AddressOf OnPanelChanged))
        Me.scrollHost.AddScrollHandler(New ScrollHost.ScrollHandler(AddressOf OnRequiredControls))
    End Sub

    Public Overrides Sub Execute()
        Me.editorForm.VisibilityToggling = True
        Me.layoutOptions.Execute()
        Me.editorForm.ShowSkinFocusRect = Me.layoutOptions.ShowSkinFocusRect
        ' Cleared after copying, so the flag is handed over once and does not carry into the next
        ' Execute.
        Me.layoutOptions.ShowSkinFocusRect = False
    End Sub

    Public Overrides Function HasChanges() As Boolean
        Return Me.layoutOptions.HasChanges()
    End Function

    Public Overrides Sub SetDirty(ByVal value As Boolean)
        Me.layoutOptions.SetDirty(value)
    End Sub

    Protected Overrides Sub OnResized()
        Me.scrollHost.Dimensions = Me.Size
        ' The scroll range tracks the panel height, so the content stays fully reachable after a
        ' resize.
        Me.scrollHost.VerticalScrollHeight = Me.layoutOptions.Height
    End Sub

    Private Sub OnPanelShown(ByVal e2 As Object, ByVal e3 As EventArgs)
        Dim position As Integer = (Me.layoutOptions.GetPanelTop() - DisplayScale.ScaleTable(50))
        If ((position + Me.scrollHost.Height) > Me.layoutOptions.Height) Then
            position = Me.layoutOptions.Height - Me.scrollHost.Height
        End If
        If (position < 0) Then
            position = 0
        End If
        Me.scrollHost.VerticalScrollPosition = position
    End Sub

    Private Sub OnRequiredControls(ByVal e2 As Object, ByVal e3 As ScrollEventArgs)
        ComboBoxControl.CloseDropDowns()
    End Sub

    Private Sub OnPanelChanged()
        If InvokeDelegate IsNot Nothing Then
            InvokeDelegate.Invoke()
        End If
    End Sub

End Class
