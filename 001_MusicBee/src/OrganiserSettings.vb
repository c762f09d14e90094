' Holds the options for organising and syncing files to a device: folders and naming patterns for
' each media type, artwork, lyrics, playlist and filter choices, and lists of included and
' excluded files. The device constructor sets defaults from the kind of device. BuildPath turns a
' file path into the form a playlist on that device uses. Clone gives a copy whose patterns and
' lists can be changed independently.
Imports System.Text
Imports MusicBee.Media

Friend NotInheritable Class OrganiserSettings
    Public IncludeArtwork As Boolean = False
    Public ShowPreview As Boolean = False
    Public SyncEnabled As Boolean = True
    Public SourceKind As AudioFormat = AudioFormat.Unknown
    Public StorageKind As EncodingPreset = EncodingPreset.Portable
    Public CopyFiles As Boolean = True
    Public OverwriteExisting As Boolean = False
    Public DeleteSource As Boolean = False
    Public TargetBitrate As Integer = 160
    Public IsFolderLocked As Boolean
    Public SkipExisting As Boolean
    Public RenameFiles As Boolean
    Public SourceType As SourceKind
    Public PrimarySortTag As TagCode = TagCode.None
    Public SecondarySortTag As TagCode = TagCode.None
    Public ArtworkMode As ArtworkSource2
    Public ResizeArtwork As Boolean
    Public FileNamePattern As PathPattern
    Public ArtworkSize As Size
    Public LyricsMode As LyricsLocation
    Public SyncLyrics As Boolean = False
    Public UsesDeviceDatabase As Boolean = False
    Public MusicFolder As FolderPath
    Public MusicPattern As PathPattern
    Public PodcastFolder As FolderPath
    Public PodcastPattern As PathPattern
    Public AudiobookFolder As FolderPath
    Public AudiobookPattern As PathPattern
    Public VideoFolder As FolderPath
    Public VideoPattern As PathPattern
    Public UseFilter As Boolean
    Public Filter As LibraryFilter = LibraryFilter.MusicLibrary
    Public Playlists As New List(Of String)
    Public SortedItems As New SortedItemList
    Public IncludeFilesEnabled As Boolean
    Public IncludedFiles As New List(Of FilePath2)
    Public ExcludeFilesEnabled As Boolean
    Public ExcludedFiles As New List(Of FilePath2)
    Public IsDirty As Boolean
    Public SyncPlayCounts As Boolean
    Public SyncRatings As Boolean
    Public CreateFolders As Boolean
    Public PlaylistType As PlaylistFormat
    Public PlaylistFolder As FolderPath
    Public UseRelativePaths As Boolean
    Public PathSeparator As String
    ''' <summary>
    ''' The buffer is shared by all instances, so BuildPath locks it around each relative-path call.
    ''' </summary>
    Private Shared ReadOnly _pathBuffer As New StringBuilder(260)

    ''' <summary>
    ''' Leaves patterns and folders unset. Clone needs FileNamePattern, MusicPattern,
    ''' AudiobookPattern and VideoPattern to be set, which the device constructor does.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal device As SyncDevice)
        ' Mtp and Wmdm devices embed artwork with no size. Other devices link to the organised
        ' copy, sized to the widest of the device's image sizes, or 200 by 200 when it lists none.
        ' Only a strictly wider size replaces the current one, so among equal widths the first is
        ' kept.
        If device._deviceKind = DeviceKind.Mtp OrElse device._deviceKind = DeviceKind.Wmdm Then
            ArtworkSize = Size.Empty
            ArtworkMode = ArtworkSource2.EmbedInFile
        Else
            If device._imageSizes.Count = 0 Then
                ArtworkSize = New Size(200, 200)
            Else
                ArtworkSize = Size.Empty
                For Each imageSize As Size In device._imageSizes
                    If imageSize.Width > ArtworkSize.Width Then
                        ArtworkSize = imageSize
                    End If
                Next
            End If
            ArtworkMode = ArtworkSource2.LinkToOrganisedCopy
        End If
        FileNamePattern = New PathPattern(New TagValue() {New TagValue(TagCode.AlbumArtist, " - "), New TagValue(TagCode.Album)}, False)
        MusicPattern = New PathPattern(New TagValue() {New TagValue(TagCode.AlbumArtist, "\"), New TagValue(TagCode.Album, "\"), New TagValue(TagCode.TrackNumber, " - "), New TagValue(TagCode.TrackTitle)}, False)
        MusicFolder = CType("Music\", FolderPath)
        PodcastFolder = CType("Podcasts\", FolderPath)
        PodcastPattern = Nothing
        AudiobookFolder = CType("Audiobooks\", FolderPath)
        AudiobookPattern = New PathPattern(New TagValue() {New TagValue(TagCode.Album, " - "), New TagValue(TagCode.Artist, "\"), New TagValue(TagCode.TrackNumber, " "), New TagValue(TagCode.TrackTitle)}, False)
        VideoFolder = CType("Video\", FolderPath)
        VideoPattern = New PathPattern(New TagValue() {New TagValue(TagCode.Album, "\"), New TagValue(TagCode.TrackTitle)}, False)
        IsDirty = False
        ' Only iPod devices use the device database, and with it the iTunes database playlist
        ' format; every other kind gets M3u.
        UsesDeviceDatabase = (device._deviceKind = DeviceKind.IPod)
        If Not UsesDeviceDatabase Then
            PlaylistType = PlaylistFormat.M3u
        Else
            PlaylistType = PlaylistFormat.ITunesDatabase
        End If
        ' Android devices get "/" and a playlist folder under Music; every other kind uses "\" and
        ' a top-level Playlists folder.
        If device._deviceKind <> DeviceKind.Android Then
            PathSeparator = "\"
            PlaylistFolder = CType("Playlists\", FolderPath)
        Else
            PathSeparator = "/"
            PlaylistFolder = CType("Music\Playlists\", FolderPath)
        End If
    End Sub

    ''' <summary>
    ''' The track object's type is chosen by TagReader from the source and storage kinds.
    ''' </summary>
    Public Function CreateStorage() As AlbumTrack
        Return TagReader.CreateTrack(SourceKind, StorageKind)
    End Function

    ''' <summary>
    ''' Returns the path a playlist entry holds for a file, starting from its path relative to the
    ''' device root. With UseRelativePaths set, the path is made relative to the playlist folder,
    ''' with both sides given the same "A:\" prefix so they share a root; if that call fails, the
    ''' root-relative path is kept. Otherwise the separator is put in front, so "Music\A\b.mp3"
    ''' becomes "\Music\A\b.mp3". With "/" as the separator, backslashes are swapped, giving
    ''' "/Music/A/b.mp3".
    ''' </summary>
    Public Function BuildPath(ByVal file As FilePath2, ByVal root As FolderPath, ByVal playlistFolder As FolderPath) As String
        Dim path As String = CType(file.GetRelativeTo(root), String)
        If UseRelativePaths Then
            SyncLock _pathBuffer
                Dim fromPath As String = "A:\" & playlistFolder.GetRelativeTo(root)
                Dim toPath As String = "A:\" & path
                If FileServices.PathRelativePathTo(_pathBuffer, fromPath, 16, toPath, 0) Then
                    path = _pathBuffer.ToString()
                End If
            End SyncLock
        Else
            path = PathSeparator & path
        End If
        If PathSeparator.IndexOf("/"c) = -1 Then
            Return path
        Else
            Return path.Replace("\"c, "/"c)
        End If
    End Function

    Public Function Clone() As OrganiserSettings
        ' MemberwiseClone copies every field as it stands. The patterns are then replaced with
        ' Clone2 results and the lists with new lists, so adding or removing items on the copy
        ' leaves the original's lists unchanged. PodcastPattern is Nothing after the device
        ' constructor and is checked for that.
        Dim copy As OrganiserSettings = CType(MemberwiseClone(), OrganiserSettings)
        copy.FileNamePattern = FileNamePattern.Clone2()
        copy.MusicPattern = MusicPattern.Clone2()
        copy.PodcastPattern = If(PodcastPattern Is Nothing, Nothing, PodcastPattern.Clone2())
        copy.AudiobookPattern = AudiobookPattern.Clone2()
        copy.VideoPattern = VideoPattern.Clone2()
        copy.Playlists = New List(Of String)(Playlists)
        copy.SortedItems = New SortedItemList(SortedItems)
        copy.IncludedFiles = New List(Of FilePath2)(IncludedFiles)
        copy.ExcludedFiles = New List(Of FilePath2)(ExcludedFiles)
        Return copy
    End Function

    ''' <summary>
    ''' True for every playlist format other than None.
    ''' </summary>
    Public Function IsExtended() As Boolean
        Return PlaylistType <> PlaylistFormat.None
    End Function
End Class
