Imports MusicBee.Controls

Partial Friend NotInheritable Class LyricsWindow
  Inherits Form

  Private ReadOnly lyricsPanel As New LyricsPanel(PanelContainer.MainApplication)
  Private ReadOnly saveLyrics As New Button
  Private ReadOnly cancelEdit As New Button
  Private ReadOnly plusFont As New Button
  Private ReadOnly minusFont As New Button

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    RemoveHandler Media.PlayManager.PlayStarted, AddressOf PlayManager_PlayStarted
    MyBase.Dispose(disposing)
  End Sub
End Class
