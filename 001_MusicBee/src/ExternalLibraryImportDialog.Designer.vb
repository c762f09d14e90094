Partial Class ExternalLibraryImportDialog
    Inherits MusicBee.Controls.Form

    Private ReadOnly mainPanel As New MusicBee.Controls.Panel
    Private ReadOnly locateItunesButton As New MusicBee.Controls.Button
    Private ReadOnly existingFileOptionsPanel As New MusicBee.Controls.Panel
    Private ReadOnly existingSynchCounters As New MusicBee.Controls.RadioButton
    Private ReadOnly existingNoSynch As New MusicBee.Controls.RadioButton
    Private ReadOnly existingFileHandlingLabel As New MusicBee.Controls.Label
    Private ReadOnly destinationLabel As New MusicBee.Controls.Label
    Private ReadOnly addToLibrary As New MusicBee.Controls.RadioButton
    Private ReadOnly addToInbox As New MusicBee.Controls.RadioButton
    Private ReadOnly processingMessage As New MusicBee.Controls.Label
    Private ReadOnly headerMessage As New MusicBee.Controls.Label
    Private ReadOnly closeButton As New MusicBee.Controls.Button
    Private ReadOnly actionButton As New MusicBee.Controls.Button

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Abort()
        MyBase.Dispose(disposing)
    End Sub

End Class
