<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AutoDjPanel
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler NowPlayingQueue.AutoDj.AutoDjStarted, AddressOf OnAutoDjStarted
        RemoveHandler NowPlayingQueue.AutoDj.AutoDjStopped, AddressOf OnAutoDjStopped
        Try
            filterToolTip.Dispose()
            FileServices.ReleaseControl(Me)
        Catch ex As Exception
        End Try
        MyBase.Dispose(disposing)
    End Sub

    Private optRandom As CheckBoxControl
    Private txtMinSimilarity As TextBoxControl
    Private lblMinSimilarityPercent As TextLabel
    Private lblDifferentArtist As TextLabel
    Private tbArtistBias As SeekBar
    Private optHigherRating As CheckBoxControl
    Private optSimilarArtist As CheckBoxControl
    Private filterToolTip As System.Windows.Forms.ToolTip
    Private pnlSeparator1 As ScrollHost
    Private txtArtistGap As TextBoxControl
    Private lblArtistGap As TextLabel
    Private lblModeHeader As TextLabel
    Private btnEditFilter As MessageButton
    Private chkApplyFilter As CheckBoxControl2
    Private btnSourceFolders As AttachedButton
    Private cboPlaylist As ComboBoxControl
    Private cboLibraries As ComboBoxControl
    Private pnlSeparator2 As ScrollHost
    Private optLibrary As CheckBoxControl
    Private optPlaylist As CheckBoxControl
    Private optFolders As CheckBoxControl
    Private btnPreview As MessageButton
    Private lblUpcomingSuffix As TextLabel
    Private txtUpcoming As TextBoxControl
    Private lblUpcoming As TextLabel
    Private txtInitialSize As TextBoxControl
    Private lblInitialSize As TextLabel
    Private btnStart As MessageButton
    Private lblSourceHeader As TextLabel
    Private lblMinSimilarity As TextLabel
    Private cboSimilarityType As ComboBoxControl
    Private optRecentlyAdded As CheckBoxControl
    Private lblOptionsHeader As TextLabel
    Private chkSimilarity As CheckBoxControl2
    Private cboShuffleBy As ComboBoxControl
    Private components As System.ComponentModel.IContainer
End Class
