<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class PluginSettingsPanel
 Inherits ActionHost

 Private pnlPlugins As ScrollHost
 Private lastFmPanel As ScrollHost
 Private chkScrobbleDevices As CheckBoxControl2
 Private lblScrobbleDevices As TextLabel
 Private chkSyncLovedTracks As CheckBoxControl2
 Private lblSyncLovedTracks As TextLabel
 Private chkSyncPlayCounts As CheckBoxControl2
 Private lblSyncPlayCounts As TextLabel
 Private chkExcludePodcasts As CheckBoxControl2
 Private lblLastFmHeader As TextLabel
 Private lblExcludeFolders As StaticStateControl
 Private btnExcludeFolders As AttachedButton
 Private lblLastFmInfo As TextLabel
 Private cdArtPanel As ScrollHost
 Private lblCdArtInfo As TextLabel
 Private chkCdArtLaunch As CheckBoxControl2
 Private lblCdArtHeader As TextLabel
 Private cdArtStatic As StaticStateControl
 Private miniLyricsPanel As System.Windows.Forms.Panel
 Private chkSearchEmbedded As CheckBoxControl2
 Private optCustomPath As CheckBoxControl
 Private optDefaultPath As CheckBoxControl
 Private txtSearchPath As TextBoxControl
 Private chkSearchDownloaded As CheckBoxControl2
 Private btnAddPlugin As MessageButton

 Protected Overrides Sub Dispose(ByVal disposing As Boolean)
  errorProvider.Dispose()
  MyBase.Dispose(disposing)
 End Sub

End Class
