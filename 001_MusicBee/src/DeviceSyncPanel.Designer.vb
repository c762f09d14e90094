<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class DeviceSyncPanel
    Inherits ThemedUserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If _countThread IsNot Nothing AndAlso _countThread.IsAlive Then
            _countThread.Abort()
        End If
        If _previewThread IsNot Nothing AndAlso _previewThread.IsAlive Then
            _previewThread.Abort()
        End If
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private PlaylistsList As ObjectListControl
    Private PlaylistsPanel As ScrollHost
    Private SelectedPlaylistsRadio As CheckBoxControl
    Private AllPlaylistsRadio As CheckBoxControl
    Private PlaylistsCheck As CheckBoxControl2
    Private LibraryFilterRadio As CheckBoxControl
    Private LibraryAllRadio As CheckBoxControl
    Private LibraryCheck As CheckBoxControl2
    Private FoldersText As TextBoxControl
    Private FoldersCheck As CheckBoxControl2
    Private SelectedPodcastsRadio As CheckBoxControl
    Private AllPodcastsRadio As CheckBoxControl
    Private PodcastsCheck As CheckBoxControl2
    Private DeletePlayedCheck As CheckBoxControl2
    Private ExcludePlayedCheck As CheckBoxControl2
    Private PodcastsList As ObjectListControl
    Private AudiobooksCheck As CheckBoxControl2
    Private VideoCheck As CheckBoxControl2
    Private ContentPanel As ScrollHost
    Private SourcesPage As ScrollHost
    Private FormatPage As ScrollHost
    Private NamingPage As ScrollHost
    Private PreviewPage As ScrollHost
    Private IncludeArtworkCheck As CheckBoxControl2
    Private PreviewDetailsCheck As CheckBoxControl2
    Private ShowPreviewCheck As CheckBoxControl2
    Private ExtraOptionCheck As CheckBoxControl2
    Private FormatCombo As ComboBoxControl
    Private PresetCombo As ComboBoxControl
    Private ArtistSortCheck As CheckBoxControl2
    Private FormatOptionsPanel As ScrollHost
    Private BitrateText As TextBoxControl
    Private ExceptFilesCheck As CheckBoxControl2
    Private BitrateLabel As TextLabel
    Private OverwriteRadio As CheckBoxControl
    Private CopyFilesRadio As CheckBoxControl
    Private ConvertAllRadio As CheckBoxControl
    Private FormatHeaderLabel As TextLabel
    Private FormatLabel As TextLabel
    Private ConvertFormatCheck As CheckBoxControl2
    Private AlbumSourceRadio As CheckBoxControl
    Private TrackSourceRadio As CheckBoxControl
    Private GroupBySourceCheck As CheckBoxControl2
    Private TargetFolderCombo As ComboBoxControl
    Private AudiobookPathText As CommandItem2
    Private AudiobookPathLabel As TextLabel
    Private VideoPathText As CommandItem2
    Private VideoPathLabel As TextLabel
    Private PodcastPathText As CommandItem2
    Private MusicPathText As CommandItem2
    Private PodcastPathLabel As TextLabel
    Private MusicPathLabel As TextLabel
    Private TargetFolderLabel As TextLabel
    Private PlaylistFormatCombo As ComboBoxControl
    Private OverwritePlaylistsCheck As CheckBoxControl2
    Private CreateFoldersCheck As CheckBoxControl2
    Private PathSeparatorText As TextBoxControl
    Private PathSeparatorLabel As TextLabel
    Private PlaylistFolderText As TextBoxControl
    Private PlaylistFolderLabel As TextLabel
    Private PlaylistFormatLabel As TextLabel
    Private PlaylistsHeaderLabel As TextLabel
    Private ArtworkHeaderLabel As TextLabel
    Private ArtworkPanel As ScrollHost
    Private ArtworkSizeText As TextBoxControl
    Private ArtworkPathText As CommandItem2
    Private NoArtworkRadio As CheckBoxControl
    Private KeepArtworkCheck As CheckBoxControl2
    Private FolderThumbRadio As CheckBoxControl
    Private EmbedArtworkRadio As CheckBoxControl
    Private ArtworkPathLabel As TextLabel
    Private ResizeArtworkCheck As CheckBoxControl2
    Private LinkArtworkRadio As CheckBoxControl
    Private ArtworkSizeLabel As TextLabel
    Private SourcesHeaderLabel As TextLabel
    Private ErrorProvider1 As System.Windows.Forms.ErrorProvider
    Private components As System.ComponentModel.IContainer
    Private ToolTip1 As System.Windows.Forms.ToolTip
    Private OptionsScrollHost As ScrollHost
    Private PreviewGrid As GridControlBase
    Private PreviewHeaderLabel As TextLabel
    Private FileSizeLabel As TextLabel
    Private SpaceAfterSyncLabel As TextLabel
    Private PreviewSummaryPanel As ScrollHost
    Private DefaultPathsRadio As CheckBoxControl
    Private CustomPathsRadio As CheckBoxControl
    Private LibraryFilterCombo As ComboBoxControl
    Private RelativePathsCheck As CheckBoxControl2
    Private ArtistTagRadio As CheckBoxControl
    Private SortArtistTagRadio As CheckBoxControl
    Private AllowFolderChangesCheck As CheckBoxControl2
    Private UpdateTagsCheck As CheckBoxControl2
    Private LyricsPanel As ScrollHost
    Private LyricsFileRadio As CheckBoxControl
    Private LyricsEmbedRadio As CheckBoxControl
    Private LyricsHeaderLabel As TextLabel
    Private LyricsDefaultRadio As CheckBoxControl
    Private SelectAllButton As MessageButton
    Private GenreCategoryCheck As CheckBoxControl2

End Class
