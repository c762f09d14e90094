''' <summary>
''' Popup window that shows the now-playing tracks in a header-less track-detail list, using the
''' floating-window field set and the shared album-and-tracks layout; the hosted panel fills the
''' client area when built and again whenever the layout size changes.
''' </summary>
Friend Class PlayingTracksPopupWindow
    Inherits Controls.Form
    Private ReadOnly tracksPanel As New PlayingTracksPanel(PanelContainer.NowPlayingPopup, ControlClassId.Control)

    Public Sub New()
        MyBase.New(True)
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowIcon = False
        Me.Text = Localisation.GetTranslation("Main.tree.NoPl", "Now Playing")
        Me.SetClientSize(Display.GetDpiScaledSize(New Size(400, 510)))

        tracksPanel.Bounds = Me.ClientRectangle
        tracksPanel.Settings.ListType = MediaListType.TrackDetail
        tracksPanel.Settings.AlbumAndTracksLayout = Settings.LayoutConfiguration.AlbumAndTracksLayout
        tracksPanel.Settings.HideHeader = True
        tracksPanel.Settings.Fields = Settings.PanelConfiguration.PlayingTracks.FloatingWindow.TrackDetailFields.ToArray
        ' Applied only after every setting above is assigned, so the panel picks them up together.
        tracksPanel.UpdateConfiguration(False)

        Me.Controls.Add(tracksPanel)
    End Sub

    Protected Overrides Sub OnLayoutSizeChanged(invalidatedHorizontalArea As Rectangle, invalidatedVerticalArea As Rectangle)
        ' Re-fits the panel so it keeps filling the resized client area.
        tracksPanel.Bounds = Me.ClientRectangle
    End Sub
End Class
