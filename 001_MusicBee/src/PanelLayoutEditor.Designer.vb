Partial Class PanelLayoutEditor
    Inherits Controls.Form

    Private ReadOnly artworkSettingsPanel As New PanelLayoutArtworkPanel
    Private ReadOnly albumAndTracksSettingsPanel As New PanelLayoutAlbumAndTracks
    Private ReadOnly trackDetailSettingsPanel As New PanelLayoutTrackDetailPanel

    Private ReadOnly optionsSelector As New Controls.ListBox
    Private ReadOnly customViewsSelector As New Controls.ComboBox
    Private ReadOnly configureFieldsButton As New Controls.Button
    Private ReadOnly applyButton As New Controls.Button
    Private ReadOnly actionButton As New Controls.Button
    Private ReadOnly closeButton As New Controls.Button

    Private ReadOnly layoutOverrides As New LayoutOverridePanel
End Class
