''' <summary>
''' Options page that combines an embedded Last.fm settings page with switches for the taskbar
''' thumbnail player. The constructor lays out the page and loads the checkboxes from
''' SettingsHub.ThumbPlayerSettings. Execute writes them back and rebuilds the taskbar buttons, and
''' HasChanges reports changes from either this page or the embedded one. Checkbox handlers keep
''' artwork-only tied to the preview switch and keep the button total at seven or fewer.
''' </summary>
Friend NotInheritable Class OptionsPage

    Private ReadOnly _lastFmPage As New LastFmSettingsPage(True)

    Public Sub New()
        InitializeComponent()
        Localiser.ApplyTranslations("Sys", Me.Controls)
        ResizeAndTheme()
        _lastFmHeading._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        _lastFmHeading.Font = Fonts.BoldFont
        _taskbarHeading._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        _taskbarHeading.Font = Fonts.BoldFont
        _lastFmPage.Location = New Point(DisplayScale.ScaleHorizontal(20), _lastFmHeading.BottomEdge)
        ' On large-scale displays, each control whose top is at or below the taskbar heading moves
        ' down by the scaled offset, while controls above it stay where they are.
        If DisplayScale.IsLargeScale() Then
            Dim top As Integer = _taskbarHeading.TopEdge
            Dim offset As Integer = DisplayScale.ScaleTable(CInt(10.0F * DisplayScale.ScaleFactor))
            For Each item As TooltipControl In Me.Controls
                If item.TopEdge >= top Then
                    item.TopEdge += offset
                End If
            Next
        End If
        _lastFmPage.TabStop = True
        Me.Controls.Add(_lastFmPage)
        ' Hooked before the preview box is loaded, so a change made while loading already sets the
        ' artwork-only box's enabled state.
        _previewCheckBox.AddCheckedChanged(AddressOf PreviewCheckedChanged)
        _previewCheckBox.Checked = SettingsHub.ThumbPlayerSettings.TaskbarPreview
        _artworkOnlyCheckBox.Checked = SettingsHub.ThumbPlayerSettings.TaskbarPreview AndAlso SettingsHub.ThumbPlayerSettings.ShowArtworkOnly
        _stopCheckBox.Checked = SettingsHub.ThumbPlayerSettings.ShowStopButton
        _ratingCheckBox.Checked = SettingsHub.ThumbPlayerSettings.ShowRatingButtons
        _loveCheckBox.Checked = SettingsHub.ThumbPlayerSettings.ShowLastFmLoveButton
        _shuffleCheckBox.Checked = SettingsHub.ThumbPlayerSettings.ShowShuffleButton
        _volumeCheckBox.Checked = SettingsHub.ThumbPlayerSettings.ShowVolumeButtons
        _muteCheckBox.Checked = SettingsHub.ThumbPlayerSettings.ShowMuteButton
        HookChangeHandlers()
        ' The limit handlers are attached only after every box has been loaded, so loading saved
        ' settings never runs the seven-button check.
        _stopCheckBox.AddCheckedChanged(AddressOf ButtonCheckedChanged)
        _ratingCheckBox.AddCheckedChanged(AddressOf ButtonCheckedChanged)
        _loveCheckBox.AddCheckedChanged(AddressOf ButtonCheckedChanged)
        _shuffleCheckBox.AddCheckedChanged(AddressOf ButtonCheckedChanged)
        _volumeCheckBox.AddCheckedChanged(AddressOf ButtonCheckedChanged)
        _muteCheckBox.AddCheckedChanged(AddressOf ButtonCheckedChanged)
    End Sub

    Public Overrides Sub Execute()
        _lastFmPage.Execute()
        ' The taskbar representation is switched only when the preview setting actually changes.
        If _previewCheckBox.Checked <> SettingsHub.ThumbPlayerSettings.TaskbarPreview Then
            SettingsHub.ThumbPlayerSettings.TaskbarPreview = _previewCheckBox.Checked
            TaskbarIntegration.SetIconicRepresentation(SettingsHub.ThumbPlayerSettings.TaskbarPreview)
        End If
        ' Artwork-only is saved as false whenever preview is off, whatever its box shows.
        SettingsHub.ThumbPlayerSettings.ShowArtworkOnly = SettingsHub.ThumbPlayerSettings.TaskbarPreview AndAlso _artworkOnlyCheckBox.Checked
        SettingsHub.ThumbPlayerSettings.ShowStopButton = _stopCheckBox.Checked
        SettingsHub.ThumbPlayerSettings.ShowRatingButtons = _ratingCheckBox.Checked
        SettingsHub.ThumbPlayerSettings.ShowLastFmLoveButton = _loveCheckBox.Checked
        SettingsHub.ThumbPlayerSettings.ShowShuffleButton = _shuffleCheckBox.Checked
        SettingsHub.ThumbPlayerSettings.ShowVolumeButtons = _volumeCheckBox.Checked
        SettingsHub.ThumbPlayerSettings.ShowMuteButton = _muteCheckBox.Checked
        TaskbarIntegration.RebuildButtons()
    End Sub

    Public Overrides Function HasChanges() As Boolean
        Return MyBase.HasChanges() OrElse _lastFmPage.HasChanges()
    End Function

    Public Overrides Sub SetDirty(value As Boolean)
        MyBase.SetDirty(value)
    End Sub

    Protected Overrides Sub OnResized()
        ' Stretches the embedded page from its own left edge to this page's right edge.
        _lastFmPage.Width = Me.Width - _lastFmPage.Left
    End Sub

    Private Sub PreviewCheckedChanged(sender As Object, e As EventArgs)
        _artworkOnlyCheckBox.EnabledFlag = _previewCheckBox.Checked
        If Not _previewCheckBox.Checked Then
            _artworkOnlyCheckBox.Checked = False
        End If
    End Sub

    Private Sub ButtonCheckedChanged(sender As Object, e As EventArgs)
        Dim checkBox As CheckBoxControl2 = DirectCast(sender, CheckBoxControl2)
        If checkBox.Checked Then
            ' Counts thumbnail buttons: 3 are always present, rating and volume take 2 each, and
            ' each other button takes 1. For example, rating and volume on gives 7, so ticking
            ' stop gives 8 and the box is unticked again, which re-enters this handler with
            ' Checked false and does nothing.
            Dim count As Integer = 3
            If _stopCheckBox.Checked Then
                count += 1
            End If
            If _ratingCheckBox.Checked Then
                count += 2
            End If
            If _loveCheckBox.Checked Then
                count += 1
            End If
            If _shuffleCheckBox.Checked Then
                count += 1
            End If
            If _muteCheckBox.Checked Then
                count += 1
            End If
            If _volumeCheckBox.Checked Then
                count += 2
            End If
            If count > 7 Then
                MessageDialog.ShowError(Localiser.GetText("Sys.msg.Tttpsamo7b", "The taskbar thumbnail player supports a maximum of 7 buttons which cannot be exceeded."))
                checkBox.Checked = False
            End If
        End If
    End Sub
End Class
