''' <summary>
''' Loads a ColumnSettings object into five rows of tag, font and width controls plus check boxes
''' and radio groups, and writes it back. ApplySettings wires change handlers before setting the
''' values, then collapses the layout panel. SaveSettings maps the controls back, makes Frozen true
''' unless docking is on with Off selected, and clears the dirty flag. The handlers keep dependent
''' controls consistent: unticking totals forces Unsorted and clears Hidden, and Hidden is enabled
''' only while Unsorted is selected. When visibility changes, ShowSettings shifts every control at
''' or below the layout panel by its height plus a scaled gap and resets scrolling.
''' </summary>
Friend NotInheritable Class ExpandableSettingsPanel

    Private Shared ReadOnly expandImage As Bitmap = IconResources.ExpandSolidIcon
    Private Shared ReadOnly collapseImage As Bitmap

    Private loaded As Boolean
    Private ReadOnly contentHost As ScrollHost
    Private ReadOnly tagCombos(4) As ComboBoxControl
    Private ReadOnly fontPickers(4) As FontPicker
    Private ReadOnly widthCombos(4) As ComboBoxControl
    Private settingsVisible As Boolean
    Private ReadOnly layoutPanel As TagLayoutPanel

    Shared Sub New()
        ImageLoader.ApplyTint(ExpandableSettingsPanel.expandImage, BarImageRenderer.Shell.Palette.RenderHelper.IconColor)
        ExpandableSettingsPanel.collapseImage = ImageLoader.CreateTinted(IconResources.CollapseSolidIcon, BarImageRenderer.Shell.Palette.RenderHelper.IconColor)
    End Sub

    Public Sub ApplySettings(settings As ColumnSettings)
        Me.loaded = False
        For i As Integer = 0 To 4
            GroupingTags.FillTagOptions(Me.tagCombos(i), settings.Columns(i), True, Nothing, Nothing, Nothing)
            Me.fontPickers(i).Font = settings.Fonts(i)
            GroupingTags.SetRatingFromPercent(Me.widthCombos(i), settings.ColumnWidths(i))
        Next
        Me.showHeadersCheck.Checked = settings.ShowHeaders
        If Not Me.loaded Then
            Me.customFontsCheck.AddCheckedChanged(AddressOf Me.CustomFontsChanged)
        End If
        Me.customFontsCheck.Checked = settings.Fonts(0) IsNot Nothing
        Me.wrapTextCheck.Checked = settings.WrapText
        Me.autoSizeRadio.LeftEdge = Me.fixedSizeRadio.RightEdge + DisplayScale.ScaleTable(12)
        Me.autoSizeRadio.Selected = settings.AutoSize
        Me.fixedSizeRadio.Selected = Not settings.AutoSize
        Me.hideIconsCheck.Checked = Not settings.ShowIcons
        Me.hiddenCheck.LeftEdge = Me.unsortedRadio.RightEdge
        Me.showTotalsCheck.AddCheckedChanged(AddressOf Me.ShowTotalsChanged)
        Me.unsortedRadio.AddSelectedChanged(AddressOf Me.UnsortedChanged)
        Me.showTotalsCheck.Checked = settings.ShowTotals
        If Not settings.ShowTotals Then
            Me.unsortedRadio.Selected = True
        Else
            Me.sortableRadio.Selected = settings.Sortable
            Me.unsortedRadio.Selected = Not settings.Sortable
            Me.hiddenCheck.Checked = Not settings.Visible
        End If
        Me.alignLeftCheck.Checked = settings.TextAlignment = ContentAlignment.MiddleLeft
        Me.dockEnabledCheck.AddCheckedChanged(AddressOf Me.DockEnabledChanged)
        Me.dockOffRadio.AddSelectedChanged(AddressOf Me.DockOffChanged)
        Me.dockInPlaceRadio.AddSelectedChanged(AddressOf Me.DockInPlaceChanged)
        Me.dockRightRadio.AddSelectedChanged(AddressOf Me.DockSideChanged)
        Me.dockBottomRadio.AddSelectedChanged(AddressOf Me.DockSideChanged)
        If Not settings.Frozen Then
            Me.dockEnabledCheck.Checked = True
            Me.dockOffRadio.Selected = True
        Else
            Me.dockEnabledCheck.Checked = settings.DockPosition <> DockMode.None
            Me.dockBottomRadio.Selected = (settings.DockPosition = DockMode.Bottom)
            Me.dockRightRadio.Selected = (settings.DockPosition = DockMode.Right)
            Me.dockInPlaceRadio.Selected = (settings.DockPosition = DockMode.InPlace OrElse settings.DockPosition = DockMode.None)
        End If
        Me.layoutPanel.LoadSettings(settings)
        Me.ShowSettings(False)
        AddHandler Me.highlightRulesButton.Click, AddressOf Me.HighlightRulesButton_Click
        Me.clickToPlayCheck.Checked = AppSettings.ShowClickToPlay
        Me.loaded = True
    End Sub

    Public Overrides Sub Execute()
        Me.SaveSettings(SettingsHub.ContentLayoutSettings.ArtworkSettings)
    End Sub

    Public Sub SaveSettings(settings As ColumnSettings)
        For i As Integer = 0 To 4
            settings.Columns(i) = DirectCast(Me.tagCombos(i).SelectedObject, ColumnDefinition).Code
            If Not Me.customFontsCheck.Checked Then
                settings.Fonts(i) = Nothing
            Else
                settings.Fonts(i) = If(Me.fontPickers(i).Font Is Nothing, Nothing, CType(Me.fontPickers(i).Font.Clone, Font))
            End If
            settings.ColumnWidths(i) = GroupingTags.GetPercentFromRating(Me.widthCombos(i))
        Next
        settings.ShowHeaders = Me.showHeadersCheck.Checked
        settings.WrapText = Me.wrapTextCheck.Checked
        settings.Frozen = (Not Me.dockEnabledCheck.Checked OrElse Not Me.dockOffRadio.Selected)
        settings.DockPosition = If(Not Me.dockEnabledCheck.Checked OrElse Me.dockOffRadio.Selected, DockMode.None, If(Me.dockInPlaceRadio.Selected, DockMode.InPlace, If(Me.dockRightRadio.Selected, DockMode.Right, DockMode.Bottom)))
        settings.AutoSize = Me.autoSizeRadio.Selected
        settings.ShowIcons = Not Me.hideIconsCheck.Checked
        settings.ShowTotals = Me.showTotalsCheck.Checked
        settings.Sortable = settings.ShowTotals AndAlso Me.sortableRadio.Selected
        settings.Visible = settings.ShowTotals AndAlso Not Me.hiddenCheck.Checked
        settings.TextAlignment = If(Me.alignLeftCheck.Checked, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter)
        Me.layoutPanel.SaveSettings()
        AppSettings.ShowClickToPlay = Me.clickToPlayCheck.Checked
        Me.SetDirty(False)
    End Sub

    Public Overrides Function HasChanges() As Boolean
        Return MyBase.HasChanges() OrElse Me.layoutPanel.HasChanges()
    End Function

    Public Overrides Sub SetDirty(value As Boolean)
        MyBase.SetDirty(value)
    End Sub

    Protected Overrides Sub OnResized()
        Me.contentHost.ViewBounds = New Rectangle(0, 0, Me.Width, Me.Height)
    End Sub

    Private Sub HandleScroll(sender As Object, e As ScrollEventArgs)
        ComboBoxControl.CloseDropDowns()
    End Sub

    Private Sub CustomFontsChanged(sender As Object, e As EventArgs)
        For i As Integer = 0 To 4
            DirectCast(Me.fontPickers(i), AttachedButton).EnabledFlag = Me.customFontsCheck.Checked
            If Not Me.customFontsCheck.Checked Then
                Me.fontPickers(i).Font = Nothing
            End If
        Next
    End Sub

    Private Sub MarkDirty()
        Me.SetDirty(True)
    End Sub

    Private Sub DockPanel_Paint(sender As Object, e As PaintEventArgs)
        If Me.dockEnabledCheck.Checked AndAlso Me.dockInPlaceRadio.Selected Then
            e.Graphics.DrawImage(If(Me.settingsVisible, ExpandableSettingsPanel.collapseImage, ExpandableSettingsPanel.expandImage), New Point(DisplayScale.ScaleTable(5), Me.dockPanel.BottomEdge + DisplayScale.ScaleTable(4)))
        End If
    End Sub

    Private Sub ToggleSettings(sender As Object, e As EventArgs)
        Me.ShowSettings(Not Me.settingsVisible)
    End Sub

    Private Sub DockEnabledChanged(sender As Object, e As EventArgs)
        Me.dockPanel.EnabledFlag = Me.dockEnabledCheck.Checked
        Me.ShowSettings(False)
    End Sub

    Private Sub DockOffChanged(sender As Object, e As EventArgs)
        Me.ShowSettings(False)
    End Sub

    Private Sub DockInPlaceChanged(sender As Object, e As EventArgs)
        Me.ShowSettings(False)
    End Sub

    Private Sub DockSideChanged(sender As Object, e As EventArgs)
        Me.ShowSettings(False)
    End Sub

    Private Sub ShowSettings(show As Boolean)
        Dim offset As Integer = 0
        If show Then
            If Not Me.settingsVisible Then
                Me.layoutPanel.Visible = True
                Me.settingsVisible = True
                offset = Me.layoutPanel.Height + DisplayScale.ScaleTable(6)
            End If
        ElseIf Me.settingsVisible Then
            Me.layoutPanel.Visible = False
            Me.settingsVisible = False
            offset = -Me.layoutPanel.Height - DisplayScale.ScaleTable(6)
        End If
        If offset <> 0 Then
            Me.contentHost.VerticalScrollPosition = 0
            Me.contentHost.VerticalScrollHeight = 0
            Dim bottom As Integer = 0
            For Each child As Control In Me.contentHost.Controls
                Dim movable As TooltipControl = TryCast(child, TooltipControl)
                If movable IsNot Nothing AndAlso movable.TopEdge >= Me.layoutPanel.Top Then
                    movable.TopEdge += offset
                    If movable.BottomEdge > bottom Then
                        bottom = movable.BottomEdge
                    End If
                End If
            Next
            If Me.settingsVisible Then
                Me.contentHost.VerticalScrollHeight = bottom + DisplayScale.ScaleTable(10)
                Me.contentHost.VerticalScrollPosition = Me.showTotalsCheck.TopEdge
            End If
            Me.settingsToggleButton.Text = If(show, Localiser.GetText("PLE.msg.cltohisett", "Hide Settings"), Localiser.GetText("PLE.msg.cltoshsett", "Show Settings"))
        End If
        Me.settingsToggleButton.SetEnabled(Me.dockEnabledCheck.Checked AndAlso Me.dockInPlaceRadio.Selected)
        Me.dockPanel.Invalidate()
    End Sub

    Private Sub ShowTotalsChanged(sender As Object, e As EventArgs)
        Me.totalsPanel.EnabledFlag = Me.showTotalsCheck.Checked
        If Not Me.showTotalsCheck.Checked Then
            Me.unsortedRadio.Selected = True
            Me.hiddenCheck.Checked = False
        End If
    End Sub

    Private Sub UnsortedChanged(sender As Object, e As EventArgs)
        Me.hiddenCheck.EnabledFlag = Me.unsortedRadio.Selected
        If Not Me.unsortedRadio.Selected Then
            Me.hiddenCheck.Checked = False
        End If
    End Sub

    Private Sub HighlightRulesButton_Click(sender As Object, e As EventArgs)
        Dim dialog As New HighlightRulesForm(New Point(Me.ParentForm.Left + 50, Me.ParentForm.Top + 100), False)
        Try
            dialog.ShowModal(Me)
        Finally
            DirectCast(dialog, IDisposable).Dispose()
        End Try
    End Sub

    Private Sub ReportStatus(sender As Object, e As EventArgs)
        StatusReporter.ShowStatus()
    End Sub
End Class
