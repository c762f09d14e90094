' Finds album artwork for media files, links it into their artwork lists, and keeps caches of
' picture data and properties. SetScanFilter turns the configured scan filter into three parallel
' arrays. GetFolderPictures reads those arrays to match picture files in a track's folder, so
' until SetScanFilter has run no folder picture is matched. FindAndLinkArtwork then reconciles
' each file's artwork list with the pictures found on disk. NowPlaying fetches the playing track's
' picture on background threads, with an optional web query, and rotates among several pictures on
' a timer. ProperitesCache persists per-picture properties, and ThumbCache writes resized copies
' under the album covers cache path.
Namespace Media
''' <summary>
''' Every member is Shared, so the scan filter and the temp-file list are process-wide state used by
''' the three nested classes.
''' </summary>
Friend Class AlbumArtworkManager
    ''' <summary>
    ''' Parallel to scanStringFilter and scanTemplateFilter: index i of all three describes one
    ''' expanded filter entry. GetFolderPictures uses ScanLocation(i) as the location flag for a
    ''' match found in the track's own folder.
    ''' </summary>
    Public Shared ScanLocation() As PictureLocations
    ''' <summary>
    ''' True only when the filter list contains "folder.jpg" (case-insensitive). It makes
    ''' LocalArtworkExists, FindPrimaryPicture and ThumbCache consider the folder thumb when no
    ''' artwork is listed.
    ''' </summary>
    Public Shared ScanFolderJpg As Boolean
    ''' <summary>
    ''' Set only when the very first filter entry is the translated "Embedded" label.
    ''' FindAndLinkArtwork then moves embedded pictures ahead of linked ones.
    ''' </summary>
    Private Shared scanEmbeddedFirst As Boolean
    ''' <summary>
    ''' For each index exactly one of scanStringFilter(i) and scanTemplateFilter(i) is Nothing:
    ''' literal names go here, and entries containing "&lt;" go into the template array.
    ''' </summary>
    Private Shared scanStringFilter() As String
    Private Shared scanTemplateFilter() As FileNamingConvention
    ''' <summary>
    ''' Number of temp files that were registered at the previous cleanup in NowPlaying. Only
    ''' entries below this count are deleted, so a file handed out just before a cleanup survives
    ''' until the next one.
    ''' </summary>
    Private Shared lastCachedPictureCount As Integer = 0
    ''' <summary>
    ''' Temp picture files written by GetPictureFileLink. Every access holds cachedPictureLock,
    ''' because NowPlaying deletes them from a background thread.
    ''' </summary>
    Private Shared ReadOnly cachedPictureUrls As New List(Of Url)
    Private Shared ReadOnly cachedPictureLock As New Object
    Private Shared ReadOnly cachedFolderPictures As New Dictionary(Of FolderLocation, ArtworkLocation)(FolderLocationComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Stops NowPlaying's threads and timer, then writes ProperitesCache to disk if it has unsaved
    ''' changes.
    ''' </summary>
    Public Shared Sub Dispose()
        NowPlaying.Dispose()
        ProperitesCache.Dispose()
    End Sub

    ''' <summary>
    ''' Rebuilds the scan arrays from the artwork settings. Each entry is expanded into one or more
    ''' filenames, and each filename is given a location flag (FolderThumb, LinkToOrganisedCopy or
    ''' LinkToSource) and is stored either as a literal name or as a naming template. The results
    ''' are built in local lists and assigned to the shared fields only at the end.
    ''' </summary>
    Public Shared Sub SetScanFilter()
        Dim scanLocations As New List(Of PictureLocations)
        Dim stringFilters As New List(Of String)
        Dim templateFilters As New List(Of FileNamingConvention)
        scanEmbeddedFirst = False
        Dim scanFolderThumb As Boolean = False
        For i As Integer = 0 To MusicBee.Settings.TaggingSettings.Artwork.ScanFilter.Length - 1
            ' An entry is processed only when StringHelper.IsInList, given the list, the entry and
            ' the bound i - 1, returns False.
            If Not StringHelper.IsInList(MusicBee.Settings.TaggingSettings.Artwork.ScanFilter, MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i), i - 1) Then
                Dim filenames() As String
                ' An entry ending in "*" is a wildcard extension: with "cover.*" the prefix is
                ' "cover.", which expands to cover.jpg, cover.jpeg, cover.png and cover.gif. Any
                ' other entry is used as a single filename.
                If Not MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i).EndsWith("*") Then
                    filenames = {MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i)}
                Else
                    Dim prefix As String = MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i).Substring(0, MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i).Length - 1)
                    filenames = {prefix & "jpg", prefix & "jpeg", prefix & "png", prefix & "gif"}
                End If
                Dim isArtworkFilename As Boolean
                ' The part of the entry before its last dot is compared with the artwork naming
                ' rule, after a trailing .jpg, .jpeg or .png is removed from the rule. For
                ' example, entry "cover.jpg" against rule text "Cover.png" compares "cover" with
                ' "Cover" and sets isArtworkFilename. An entry with no dot never counts as the
                ' organised artwork name.
                Dim index As Integer = MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i).LastIndexOf("."c)
                If index = -1 Then
                    isArtworkFilename = False
                Else
                    ' The three suffix checks run in sequence on the same string, so each one sees
                    ' the result of the previous strip.
                    Dim artworkPicturename As String = MusicBee.Settings.TaggingSettings.Artwork.NamingRules.ToString
                    If artworkPicturename.EndsWith(".jpg", StringComparison.OrdinalIgnoreCase) Then
                        artworkPicturename = artworkPicturename.Substring(0, artworkPicturename.Length - 4)
                    End If
                    If artworkPicturename.EndsWith(".jpeg", StringComparison.OrdinalIgnoreCase) Then
                        artworkPicturename = artworkPicturename.Substring(0, artworkPicturename.Length - 5)
                    End If
                    If artworkPicturename.EndsWith(".png", StringComparison.OrdinalIgnoreCase) Then
                        artworkPicturename = artworkPicturename.Substring(0, artworkPicturename.Length - 4)
                    End If
                    isArtworkFilename = String.Compare(MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i).Substring(0, index), artworkPicturename, StringComparison.OrdinalIgnoreCase) = 0

                End If
                ' Entries without "<" are literal filenames. Entries with "<" are parsed as
                ' FileNamingConvention templates and resolved per track in GetFolderPictures.
                If MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i).IndexOf("<"c) = -1 Then
                    Dim location As PictureLocations
                    ' A literal "folder.jpg" gets the FolderThumb flag and switches on
                    ' ScanFolderJpg for the rest of the class.
                    If String.Compare(MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i), "folder.jpg", StringComparison.OrdinalIgnoreCase) = 0 Then
                        scanFolderThumb = True
                        location = PictureLocations.FolderThumb
                    ElseIf String.Compare(MusicBee.Settings.TaggingSettings.Artwork.ScanFilter(i), Localisation.GetTranslation("Art.msg.embinfile", "Embedded"), StringComparison.OrdinalIgnoreCase) = 0 Then
                        ' The "Embedded" label adds nothing to the arrays. It is honoured only as
                        ' the first entry; at any other position it is skipped.
                        If i <> 0 Then Continue For
                        scanEmbeddedFirst = True
                        Continue For
                    ElseIf isArtworkFilename Then
                        location = PictureLocations.LinkToOrganisedCopy
                    Else
                        location = PictureLocations.LinkToSource
                    End If
                    ' Each expanded filename takes its own slot. Nothing is added to the template
                    ' array so the three arrays stay the same length.
                    For j As Integer = 0 To filenames.Length - 1
                        scanLocations.Add(location)
                        templateFilters.Add(Nothing)
                        stringFilters.Add(filenames(j))
                    Next
                Else
                    For j As Integer = 0 To filenames.Length - 1
                        ' A template entry can only map to LinkToOrganisedCopy or LinkToSource,
                        ' never to FolderThumb.
                        scanLocations.Add(If(isArtworkFilename, PictureLocations.LinkToOrganisedCopy, PictureLocations.LinkToSource))
                        stringFilters.Add(Nothing)
                        templateFilters.Add(New FileNamingConvention(filenames(j), True))
                    Next
                End If
            End If
        Next
        ScanFolderJpg = scanFolderThumb
        ScanLocation = scanLocations.ToArray
        scanStringFilter = stringFilters.ToArray
        scanTemplateFilter = templateFilters.ToArray
    End Sub
    ''' <summary>
    ''' Any listed artwork counts at once. Otherwise only a mass-storage file with folder.jpg
    ''' scanning enabled gets a disk check for its folder thumb.
    ''' </summary>
    Public Shared Function LocalArtworkExists(ByVal file As MediaFile) As Boolean
        If file.Artwork.Count > 0 Then
            Return True
        ElseIf Not file.Storage.IsMassStorageDevice OrElse Not ScanFolderJpg Then
            Return False
        Else
            Return Win32.NativeIO.File.Exists(FileLocation.GetFolderThumbUrl(file))
        End If
    End Function

    ''' <summary>
    ''' Returns the file's own primary picture. For a file-scheme track on mass storage that has
    ''' none, it falls back either to the first folder picture that matches the filter
    ''' (scanAllFolderPictures) or to the folder thumb when ScanFolderJpg is on. Non-file urls and
    ''' any exception give Nothing.
    ''' </summary>
    Public Shared Function FindPrimaryPicture(ByVal file As MediaFile, ByVal scanAllFolderPictures As Boolean) As Picture
        Try
            If file IsNot Nothing AndAlso file.Url.Scheme = UrlScheme.File Then
                Dim picture As Picture = file.GetPrimaryPicture
                If picture Is Nothing AndAlso file.Storage.IsMassStorageDevice Then
                    If scanAllFolderPictures Then
                        ' With firstOnly True the scan stops at the first match in filter order,
                        ' so artworkFiles(0) is the highest-priority picture.
                        Dim artworkFiles As List(Of ArtworkLocation) = GetFolderPictures(file, True)
                        If artworkFiles IsNot Nothing AndAlso artworkFiles.Count > 0 Then
                            Dim pictureInfo As ArtworkLocation = artworkFiles(0)
                            picture = New Picture(PictureCategory.AlbumCover)
                            ' The picture records where it came from and which file it links to,
                            ' and its data is loaded from that file, so callers get both the bytes
                            ' and the link information.
                            picture.Properties.Locations = pictureInfo.Location
                            picture.Properties.LinkedFileUrl = pictureInfo.Url
                            picture.Data = ImagingHelper.GetData(pictureInfo.Url)
                        End If
                    ElseIf ScanFolderJpg Then
                        Dim url As Url = FileLocation.GetFolderThumbUrl(file)
                        If Win32.NativeIO.File.Exists(url) Then
                            picture = New Picture(PictureCategory.AlbumCover, ImagingHelper.GetData(url))
                            picture.Properties.Locations = PictureLocations.FolderThumb
                        End If
                    End If
                End If
                Return picture
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Bitmap form of the lookup: it delegates to TryFindPrimaryPicture and ignores its Boolean, so
    ''' a failed lookup simply returns Nothing.
    ''' </summary>
    Public Shared Function FindPrimaryPicture(ByVal file As MediaFile) As Win32.SynchronisedBitmap
        If file Is Nothing Then
            Return Nothing
        End If
        Dim result As Win32.SynchronisedBitmap = Nothing
        TryFindPrimaryPicture(file, result)
        Return result
    End Function

    ''' <summary>
    ''' Sets picture and returns True when an image is found, checking sources in a fixed order.
    ''' Non-file tracks that are not podcast episodes go on only if their first artwork links a
    ''' file-scheme url. Podcast episodes use their subscription picture first. Pictures still
    ''' pending in FileManager take priority over stored artwork. Every failure path, including
    ''' exceptions, ends at NoPicture and returns False.
    ''' </summary>
    Private Shared Function TryFindPrimaryPicture(ByVal file As MediaFile, ByRef picture As Win32.SynchronisedBitmap) As Boolean
        picture = Nothing
        Try
            ' A stream or web track can still show artwork when its first picture is a linked
            ' local file. Without artwork, or with a non-file link, the search ends immediately.
            If file.Url.Scheme <> UrlScheme.File AndAlso TypeOf file IsNot PodcastEpisode Then
                If file.Artwork.Count > 0 Then
                    Dim pictureInfo As PictureInformation = file.Artwork(0)
                    Dim artworkUrl As Url = pictureInfo.LinkedFileUrl
                    If artworkUrl.Scheme <> UrlScheme.File Then
                        GoTo NoPicture
                    End If
                Else
                    GoTo NoPicture
                End If
            End If
            If TypeOf file Is PodcastEpisode Then
                picture = CType(file, PodcastEpisode).SubscriptionPicture
                If picture IsNot Nothing Then
                    Return True
                End If
            End If
            Dim pictures As List(Of Picture) = Nothing
            ' Unsaved edits win over what is stored in the file. A pending but empty picture list
            ' means no picture, even if the file still lists artwork.
            If FileManager.TryGetPendingUnsavedFilePictures(file, pictures) Then
                If pictures.Count > 0 Then
                    picture = Win32.SynchronisedBitmap.CreateFromImage(pictures(0).Data, False)
                    Return True
                Else
                    GoTo NoPicture
                End If
            End If
            ' TryGetPrimaryPictureImage is called only when artwork is listed; otherwise the
            ' method falls through and returns False.
            If file.Artwork.Count > 0 AndAlso file.TryGetPrimaryPictureImage(picture) Then
                Return True
            End If
NoPicture:
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when the folder holds no candidate image files at all, and otherwise a list,
    ''' possibly empty, of the pictures that match the current scan filter.
    ''' </summary>
    Public Shared Function GetFolderPictures(ByVal file As MediaFile, ByVal firstOnly As Boolean) As List(Of ArtworkLocation)
        Dim artworkFiles As Url() = GetFolderPictureFiles(file.Url.FolderPath)
        If artworkFiles.Length = 0 Then Return Nothing
        Return GetFolderPictures(file, artworkFiles, firstOnly)
    End Function
    ''' <summary>
    ''' Resolves every filter into a concrete filename for this track, then matches the candidate
    ''' urls filter by filter, so the result follows scan-filter priority. Any exception returns the
    ''' pictures matched so far.
    ''' </summary>
    Private Shared Function GetFolderPictures(ByVal file As MediaFile, ByVal pictureUrls As Url(), ByVal firstOnly As Boolean) As List(Of ArtworkLocation)
        Dim pictures As New List(Of ArtworkLocation)
        Try
            Dim formattedFilters(scanStringFilter.Length - 1) As String
            For i As Integer = 0 To scanStringFilter.Length - 1
                Dim template As FileNamingConvention = scanTemplateFilter(i)
                If template Is Nothing Then
                    formattedFilters(i) = scanStringFilter(i)
                ElseIf template.Rules.Length = 1 AndAlso template.Rules(0).Field = TagCode.FileName Then
                    formattedFilters(i) = file.Url.FilenameWithoutExtension & template.Rules(0).Text
                Else
                    formattedFilters(i) = template.GetFormatedUrl(file.Url.FolderPath, file, "", -1).Filename
                End If
            Next
            For i As Integer = 0 To formattedFilters.Length - 1
                Dim filter As String = formattedFilters(i)
                ' A filter starting with "*" matches any candidate whose full location ends with
                ' the rest of the filter. Every match is added as LinkToSource, skipping urls
                ' already in the list.
                If filter.StartsWith("*", StringComparison.Ordinal) Then
                    filter = filter.Substring(1)
                    For Each pictureUrl As Url In pictureUrls
                        If pictureUrl.Location.EndsWith(filter, StringComparison.OrdinalIgnoreCase) Then
                            Dim dupe As Boolean = False
                            For n As Integer = 0 To pictures.Count - 1
                                If pictures(n).Url = pictureUrl Then
                                    dupe = True
                                    Exit For
                                End If
                            Next
                            If Not dupe Then
                                pictures.Add(New ArtworkLocation(PictureLocations.LinkToSource, pictureUrl))
                                If firstOnly Then
                                    Return pictures
                                End If
                            End If
                        End If
                    Next
                Else
                    ' Exact filename comparison, ignoring case. Only the first candidate per
                    ' filter is taken: with firstOnly False the loop moves on to the next filter,
                    ' and with firstOnly True the list is returned at once.
                    For Each pictureUrl As Url In pictureUrls
                        If String.Compare(pictureUrl.Filename, filter, StringComparison.OrdinalIgnoreCase) = 0 Then
                            ' Matches found in a subfolder (possible when ScanFolders searches
                            ' recursively) are always LinkToSource; only matches in the track's
                            ' own folder take the filter's location flag.
                            If pictureUrl.FolderPath <> file.Url.FolderPath Then
                                pictures.Add(New ArtworkLocation(PictureLocations.LinkToSource, pictureUrl))
                            Else
                                pictures.Add(New ArtworkLocation(AlbumArtworkManager.ScanLocation(i), pictureUrl))
                            End If
                            If Not firstOnly Then Exit For
                            Return pictures
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
        Return pictures
    End Function
    ''' <summary>
    ''' Lists image files in the folder, searching subfolders as well when ScanFolders is enabled
    ''' and the folder is not a drive root. Files named "AlbumArt_{..." and "AlbumArtSmall.jpg" are
    ''' left out.
    ''' </summary>
    Private Shared Function GetFolderPictureFiles(ByVal parentPath As FolderLocation) As Url()
        Dim pictures As New List(Of Url)
        For Each fileUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(parentPath, "*.*", If(MusicBee.Settings.TaggingSettings.Artwork.ScanFolders AndAlso Not parentPath.IsRootFolder, Win32.DirectorySearchOption.AllDirectories, Win32.DirectorySearchOption.TopDirectoryOnly), False)
            ' The extension is wrapped in semicolons and searched in a delimited list, so only
            ' whole extensions match. For example, ".PNG" becomes ";.PNG;" and is found ignoring
            ' case.
            If ";.jpg;.jpeg;.png;.bmp;.gif;".IndexOf(";" & fileUrl.FilenameExtension & ";", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso Not fileUrl.Filename.StartsWith("AlbumArt_{", StringComparison.Ordinal) AndAlso String.Compare(fileUrl.Filename, "AlbumArtSmall.jpg", StringComparison.OrdinalIgnoreCase) <> 0 Then
                pictures.Add(fileUrl)
            End If
        Next
        Return pictures.ToArray
    End Function

    ''' <summary>
    ''' Receives the index, within the array passed to FindAndLinkArtwork, of the file about to be
    ''' scanned.
    ''' </summary>
    Public Delegate Sub ArtworkScanCallback(ByVal index As Integer)

    ''' <summary>
    ''' Reconciles each mass-storage, non-video file's artwork list with the pictures on disk, in
    ''' three passes. It drops links and folder-thumb flags whose files are gone, optionally moves
    ''' embedded pictures to the front, and then promotes or inserts folder pictures in filter
    ''' order. Returns True if any file changed; with updateCache set, each changed file is also
    ''' passed to FileManager.UpdateCache.
    ''' </summary>
    Public Shared Function FindAndLinkArtwork(ByVal files As MediaFile(), ByVal updateCache As Boolean, Optional ByVal callback As ArtworkScanCallback = Nothing) As Boolean
        Dim artworkUpdated As Boolean = False
        ' Directory listings are kept per folder for the length of this call, so tracks of one
        ' album folder share a single disk scan.
        Dim folderData As New Dictionary(Of FolderLocation, Url())(FolderLocationComparer.OrdinalIgnoreCase)
        For h As Integer = 0 To files.Length - 1
            Dim mediaFile As MediaFile = files(h)
            If mediaFile.Storage.StorageType = StorageType.MassStorage AndAlso Not File.IsVideoFile(mediaFile.Url) Then
                If callback IsNot Nothing Then callback(h)
                Dim folderPath As FolderLocation = mediaFile.Url.FolderPath
                Dim artworkFiles As Url()
                If Not folderData.TryGetValue(folderPath, artworkFiles) Then
                    artworkFiles = GetFolderPictureFiles(folderPath)
                    folderData.Add(folderPath, artworkFiles)
                End If
                Dim existingPictures As List(Of ArtworkLocation) = GetFolderPictures(mediaFile, artworkFiles, False)
                Dim fileUpdated As Boolean = False
                Try
                    ' Walks backwards because entries may be removed with RemoveAt, and removal
                    ' must not shift indexes that have not been visited yet.
                    For i As Integer = mediaFile.Artwork.Count - 1 To 0 Step -1
                        Dim pictureInfo As PictureInformation = mediaFile.Artwork(i)
                        If (pictureInfo.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource OrElse (pictureInfo.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
                            Dim artworkUrl As Url = pictureInfo.LinkedFileUrl
                            If artworkUrl.IsEmpty Then
                                fileUpdated = True
                                ' The mask is 255 Xor (LinkToOrganisedCopy Or LinkToSource), so
                                ' both link bits are cleared and every other flag in the low byte
                                ' is kept. A link with an empty url is meaningless, so it is
                                ' dropped.
                                pictureInfo.Locations = pictureInfo.Locations And (CType(255, PictureLocations) Xor (PictureLocations.LinkToOrganisedCopy Or PictureLocations.LinkToSource))
                            ElseIf mediaFile.Url.FolderPath.IsParentOf(artworkUrl) AndAlso Array.IndexOf(artworkFiles, artworkUrl) = -1 AndAlso (MusicBee.Settings.TaggingSettings.Artwork.ScanFolders OrElse artworkUrl.FolderPath = mediaFile.Url.FolderPath) Then
                                fileUpdated = True
                                pictureInfo.Locations = pictureInfo.Locations And (CType(255, PictureLocations) Xor (PictureLocations.LinkToOrganisedCopy Or PictureLocations.LinkToSource))
                                pictureInfo.LinkedFileUrl = Url.Empty
                            End If
                        End If
                        ' The FolderThumb flag is kept only while this track's folder thumb url is
                        ' among the listed files.
                        If (pictureInfo.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
                            If Array.IndexOf(artworkFiles, FileLocation.GetFolderThumbUrl(mediaFile)) = -1 Then
                                fileUpdated = True
                                pictureInfo.Locations = pictureInfo.Locations And (CType(255, PictureLocations) Xor (PictureLocations.FolderThumb))
                            End If
                        End If
                        ' An entry left with no location flags is removed; otherwise Update stores
                        ' the changed flags at index i.
                        If pictureInfo.Locations = PictureLocations.None Then
                            mediaFile.Artwork.RemoveAt(i)
                        Else
                            mediaFile.Artwork.Update(i, pictureInfo)
                        End If
                    Next
                    Dim embeddedPictures As Integer = 0
                    ' embeddedPictures counts the front slots already filled. For example, with
                    ' [linked, embedded, embedded] the entry at index 1 moves to 0 and the entry
                    ' at index 2 moves to 1, leaving a count of 2, so embedded pictures keep their
                    ' order.
                    If scanEmbeddedFirst Then
                        For i As Integer = 0 To mediaFile.Artwork.Count - 1
                            If mediaFile.Artwork(i).EmbedInFile Then
                                If i > embeddedPictures Then
                                    fileUpdated = True
                                    mediaFile.Artwork.Promote(i, embeddedPictures)
                                End If
                                embeddedPictures += 1
                            End If
                        Next
                    End If
                    ' Each folder picture, in filter order, is either found in the list (same
                    ' linked url, or both marked FolderThumb) or inserted. Either way it ends up
                    ' at the next front slot, so the list order follows filter priority.
                    For i As Integer = 0 To existingPictures.Count - 1
                        Dim pictureInfo As ArtworkLocation = existingPictures(i)
                        Try
                            Dim existingIndex As Integer = -1
                            For j As Integer = 0 To mediaFile.Artwork.Count - 1
                                Dim existingInfo As PictureInformation = mediaFile.Artwork(j)
                                If (existingInfo.LinkToFile AndAlso pictureInfo.Url = existingInfo.LinkedFileUrl) OrElse (pictureInfo.Location = PictureLocations.FolderThumb AndAlso (existingInfo.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb) Then
                                    existingIndex = j
                                    Exit For
                                End If
                            Next
                            If existingIndex >= 0 Then
                                ' An entry already in front of the current slot was placed by an
                                ' earlier pass and is not moved. An entry at the slot stays where
                                ' it is but still uses up that slot.
                                If existingIndex >= embeddedPictures Then
                                    If existingIndex > embeddedPictures Then
                                        fileUpdated = True
                                        mediaFile.Artwork.Promote(existingIndex, embeddedPictures)
                                    End If
                                    embeddedPictures += 1
                                End If
                            Else
                                ' New entries are album covers. A FolderThumb entry gets no linked
                                ' url, because its path is always derived from GetFolderThumbUrl.
                                Dim newPictureInfo As New PictureInformation(PictureCategory.AlbumCover) With {.Locations = pictureInfo.Location}
                                If pictureInfo.Location <> PictureLocations.FolderThumb Then newPictureInfo.LinkedFileUrl = pictureInfo.Url
                                mediaFile.Artwork.Insert(embeddedPictures, newPictureInfo)
                                embeddedPictures += 1
                                fileUpdated = True
                            End If
                        Catch
                        End Try
                    Next
                Catch
                End Try
                ' Only files that actually changed set the result and, if requested, go to the
                ' cache, so an unchanged library causes no writes.
                If fileUpdated Then
                    artworkUpdated = True
                    If updateCache Then FileManager.UpdateCache(mediaFile)
                End If
            End If
        Next
        Return artworkUpdated
    End Function

    ''' <summary>
    ''' Removes duplicate urls (ignoring case) and skips any file that already links at least one
    ''' picture file, then scans the rest without updating the cache.
    ''' </summary>
    Public Shared Sub FindAndLinkArtworkNewFilesOnly(ByVal files As List(Of MediaFile))
        Dim filesToScan As New List(Of MediaFile)
        Dim processedFiles As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
        For Each file As MediaFile In files
            If processedFiles.Add(file.Url) Then
                Dim hasArtwork As Boolean = False
                For Each picture As PictureInformation In file.Artwork
                    If picture.LinkToFile Then
                        hasArtwork = True
                        Exit For
                    End If
                Next
                If Not hasArtwork Then
                    filesToScan.Add(file)
                End If
            End If
        Next
        If filesToScan.Count > 0 Then
            FindAndLinkArtwork(filesToScan.ToArray, False, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Key for the picture a track would show; NowPlaying compares it to decide whether a new
    ''' retrieval is needed. Streams combine artist, title and url, so each new stream title gives a
    ''' new key. Otherwise the key is the first picture's link or the track url, then the folder
    ''' path when grouping by folder, then the track url when there is no album, and finally the
    ''' album's unique id.
    ''' </summary>
    Public Shared Function GetPictureId(ByVal file As MediaFile) As String
        If file Is Nothing Then Return Nothing
        If file.IsRadioStation OrElse file.IsContinuousStream Then
            Return file(TagCode.Artist) & file(TagCode.Title) & file.Url
        ElseIf file.Artwork.Count > 0 Then
            Dim pictureInfo As PictureInformation = file.Artwork(0)
            If pictureInfo.LinkToFile Then
                Return CStr(pictureInfo.GetLinkedFileUrl(file))
            Else
                Return CStr(file.Url)
            End If
        ElseIf MusicBee.Settings.AlbumGroupingOptions.GroupByFolder Then
            Return file.Url.FolderPath.ToString
        ElseIf Not file.AlbumHasValue Then
            Return CStr(file.Url)
        Else
            Return file.AlbumUniqueId.ToString
        End If
    End Function
    ''' <summary>
    ''' Like GetPictureId but only for listed artwork; it returns Nothing when the file has none.
    ''' </summary>
    Public Shared Function GetPrimaryPictureId(ByVal file As MediaFile) As String
        If file Is Nothing OrElse file.Artwork.Count = 0 Then Return Nothing
        Dim pictureInfo As PictureInformation = file.Artwork(0)
        If pictureInfo.LinkToFile Then
            Return CStr(pictureInfo.GetLinkedFileUrl(file))
        Else
            Return CStr(file.Url)
        End If
    End Function

    ''' <summary>
    ''' Same as the three-argument form with no fallback bitmap.
    ''' </summary>
    Public Shared Function GetPictureFileLink(ByVal file As MediaFile, Optional ByVal pictureIndex As Integer = 0) As Url
        Return GetPictureFileLink(file, pictureIndex, Nothing)
    End Function
    ''' <summary>
    ''' Produces a file url that shows the picture at pictureIndex. A non-web linked file is
    ''' returned directly. For index 0 a non-empty ThumbCache copy is preferred; other indexes read
    ''' from GetPictures. Data obtained this way is written to a new temp file and registered for
    ''' cleanup. If that fails, the given bitmap is saved as a JPEG temp file; otherwise Url.Empty
    ''' is returned.
    ''' </summary>
    Public Shared Function GetPictureFileLink(ByVal file As MediaFile, ByVal pictureIndex As Integer, ByVal picture As Win32.SynchronisedBitmap) As Url
        If pictureIndex < file.Artwork.Count Then
            Dim imageData As New BufferedData
            Dim pictureInfo As PictureInformation = file.Artwork(pictureIndex)
            If Not pictureInfo.LinkToFile OrElse pictureInfo.LinkedFileUrl.Scheme = UrlScheme.Web Then
                If pictureIndex = 0 Then
                    Dim cachedThumb As Url = ThumbCache.GetPrimaryPictureUrl(file)
                    If Not cachedThumb.IsEmpty Then
                        Dim fileInfo As FileInfo = Win32.NativeIO.File.GetFileInformation(cachedThumb)
                        ' An existing but zero-length cache file is not returned. The primary
                        ' picture data is read only when the cache file is missing.
                        If fileInfo.Exists Then
                            If fileInfo.Length > 0 Then Return cachedThumb
                        Else
                            imageData = file.GetPrimaryPictureData
                        End If
                    End If
                Else
                    Dim pictures As List(Of Picture) = file.GetPictures
                    If pictureIndex < pictures.Count Then
                        imageData = pictures(pictureIndex).Data
                    End If
                End If
            Else
                Return pictureInfo.GetLinkedFileUrl(file)
            End If
            If imageData.HasValue Then
                Try
                    Dim tempUrl As Url = FileLocation.GetTempUrl(".tmp")
                    ImagingHelper.Save(imageData, tempUrl)
                    ' Registered under the lock so that NowPlaying's cleanup deletes it later.
                    SyncLock cachedPictureLock
                        cachedPictureUrls.Add(tempUrl)
                    End SyncLock
                    Return tempUrl
                Catch
                End Try
            End If
        End If
        If picture IsNot Nothing Then
            Try
                Dim tempUrl As Url = FileLocation.GetTempUrl(".tmp")
                picture.Save(tempUrl, Imaging.ImageFormat.Jpeg)
                SyncLock cachedPictureLock
                    cachedPictureUrls.Add(tempUrl)
                End SyncLock
                Return tempUrl
            Catch
            End Try
        End If
        Return Url.Empty
    End Function

    ''' <summary>
    ''' Measures the picture at the given index (the primary picture data for index 0) and builds
    ''' its description text; a null file gives an empty string.
    ''' </summary>
    Public Shared Function GetPictureInformation(ByVal file As MediaFile, ByVal pictureIndex As Integer) As String
        If file Is Nothing Then Return ""
        Dim pictureSize As Size = Size.Empty
        If pictureIndex = 0 Then
            pictureSize = ImagingHelper.GetImageSize(file.GetPrimaryPictureData, False)
        Else
            Dim pictures As List(Of Picture) = file.GetPictures
            If pictureIndex < pictures.Count Then
                pictureSize = ImagingHelper.GetImageSize(pictures(pictureIndex).Data, False)
            End If
        End If
        Return GetPictureInformationText(file, pictureIndex, pictureSize)
    End Function
    ''' <summary>
    ''' Returns "" when the index is beyond the artwork list. Otherwise it builds lines in order:
    ''' album artist, or the translated "Unknown Artist"; album and year when the album is set; WxH
    ''' when a size is known; the category name unless Unknown; then a blank line and the picture
    ''' comments when present.
    ''' </summary>
    Private Shared Function GetPictureInformationText(ByVal file As MediaFile, ByVal pictureIndex As Integer, ByVal pictureSize As Size) As String
        Dim sizeText As String = ""
        If file Is Nothing OrElse pictureIndex >= file.Artwork.Count Then
            Return ""
        Else
            Dim artist As String = file(TagCode.AlbumArtist)
            If artist.Length = 0 Then
                artist = Localisation.GetTranslation("Main.msg.UnAr", "Unknown Artist")
            End If
            If file.AlbumHasValue Then
                artist &= Environment.NewLine & file(TagCode.AlbumAndYear)
            End If
            If Not pictureSize.IsEmpty Then
                sizeText = Environment.NewLine & pictureSize.Width & "x" & pictureSize.Height
            End If
            Dim pictureInfo As PictureInformation = file.Artwork(pictureIndex)
            If pictureInfo.Category <> PictureCategory.Unknown Then
                sizeText &= Environment.NewLine & Picture.GetPictureCategoryName(pictureInfo.Category)
            End If
            If Not String.IsNullOrEmpty(pictureInfo.Comments) Then
                sizeText &= Environment.NewLine & Environment.NewLine & pictureInfo.Comments
            End If
            Return artist & sizeText
        End If
    End Function

        ''' <summary>
        ''' Holds one active WebQueryContext for the file being played. Requests are numbered so
        ''' that only threads of the latest request report completion. startupLock guards
        ''' activeRequest, cachedAlbumPictureId, cachedPictureIndex and threadList, and each
        ''' context's RetrieveLock serialises the work done for that context.
        ''' </summary>
        Public Class NowPlaying

            ''' <summary>
            ''' Raised inside startupLock from RotatePicture, on the timer thread or on the thread
            ''' that changed the rotation.
            ''' </summary>
            Public Shared Event PictureRotated(ByVal pictureIndex As Integer, ByVal picture As Win32.SynchronisedBitmap)

            ''' <summary>
            ''' GetPictureId of the active request's file. A later request with the same id reuses
            ''' the existing context instead of starting a new one.
            ''' </summary>
            Private Shared cachedAlbumPictureId As String
            Private Shared cachedPictureIndex As Integer = 0
            Private Shared activeRequest As WebQueryContext
            ''' <summary>
            ''' Incremented on each new request and on each abort. A worker thread compares its
            ''' context Id with this value before calling back or touching the rotation.
            ''' </summary>
            Private Shared latestRequestNumber As Integer = 0
            Private Shared ReadOnly startupLock As New Object
            ''' <summary>
            ''' Threads started for the current request. When a new request starts, the old list
            ''' goes to its first thread and a fresh list takes its place.
            ''' </summary>
            Private Shared threadList As New List(Of Threading.Thread)
            ''' <summary>
            ''' In milliseconds for Threading.Timer, so each picture is shown for 30 seconds.
            ''' </summary>
            Private Const rotationInterval As Integer = 30000
            ''' <summary>
            ''' Created with only a callback, so the timer stays idle until Change gives it a due
            ''' time.
            ''' </summary>
            Private Shared ReadOnly rotationTimer As New Threading.Timer(AddressOf rotationTimer_Tick)

            ''' <summary>
            ''' Subscribes to play-state changes so that stopping playback resets the rotation to
            ''' the first picture.
            ''' </summary>
            Shared Sub New()
                AddHandler PlayManager.PlayStateChanged, AddressOf MediaPlayManager_PlayStateChanged
            End Sub

            ''' <summary>
            ''' Unsubscribes, aborts any live worker threads, and disposes the active context and
            ''' the timer.
            ''' </summary>
            Public Shared Sub Dispose()
                RemoveHandler PlayManager.PlayStateChanged, AddressOf MediaPlayManager_PlayStateChanged
                For i As Integer = threadList.Count - 1 To 0 Step -1
                    If threadList(i).IsAlive Then threadList(i).Abort()
                Next
                If activeRequest IsNot Nothing Then activeRequest.Dispose()
                rotationTimer.Dispose()
            End Sub

            ''' <summary>
            ''' Only acts while a request exists. Bumping the request number stops in-flight threads
            ''' from calling back, and clearing cachedAlbumPictureId makes the next RetrieveArtwork
            ''' start a fresh request.
            ''' </summary>
            Public Shared Sub AbortRetrieval()
                If activeRequest IsNot Nothing Then
                    latestRequestNumber += 1
                    For i As Integer = threadList.Count - 1 To 0 Step -1
                        If threadList(i).IsAlive Then threadList(i).Abort()
                    Next
                    threadList.Clear()
                    cachedAlbumPictureId = Nothing
                    If activeRequest IsNot Nothing Then
                        activeRequest.Dispose()
                        activeRequest = Nothing
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Enabling starts the timer only when a request exists. Disabling stops the timer and
            ''' jumps back to picture 0.
            ''' </summary>
            Public Shared Sub SetPictureRotation(ByVal enabled As Boolean)
                If enabled AndAlso activeRequest IsNot Nothing Then
                    rotationTimer.Change(rotationInterval, rotationInterval)
                Else
                    rotationTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                    RotatePicture(True)
                End If
            End Sub

            ''' <summary>
            ''' Stores index - 1 because RotatePicture(False) increments before showing: index 2
            ''' gives 1, which becomes 2, and index 0 gives -1, which becomes 0. Restarting the
            ''' timer gives the chosen picture a full interval. SyncLock is re-entrant, so
            ''' RotatePicture can take startupLock again on this thread.
            ''' </summary>
            Public Shared Sub SetPictureRotationIndex(ByVal index As Integer)
                SyncLock startupLock
                    If activeRequest IsNot Nothing Then
                        Dim file As MediaFile = activeRequest.SourceFile
                        If file IsNot Nothing AndAlso file.Artwork.Count > 1 AndAlso index < file.Artwork.Count Then
                            cachedPictureIndex = index - 1
                            RotatePicture(False)
                            rotationTimer.Change(rotationInterval, rotationInterval)
                        End If
                    End If
                End SyncLock
            End Sub

            ''' <summary>
            ''' Runs a retrieval for the given file without callbacks. Because the picture id
            ''' usually differs, this makes that file's context the active request.
            ''' </summary>
            Public Shared Sub PreloadPendingFile(ByVal file As MediaFile)
                RetrieveArtwork(file, Nothing, Nothing, False, False, False)
            End Sub
            ''' <summary>
            ''' Synchronous form. For a new picture id it returns a local picture at once if there
            ''' is one; otherwise it starts a worker and returns Nothing. For an unchanged id it
            ''' returns the finished image, or Nothing while work is pending.
            ''' </summary>
            Public Shared Function GetArtwork() As Win32.SynchronisedBitmap
                Return RetrieveArtwork(Player.CurrentMedia, Nothing, Nothing, False, True, Nothing)
            End Function
            ''' <summary>
            ''' Never looks up locally on the caller's thread for a new id; the worker calls
            ''' completionHandler. For an unchanged, finished request the image is returned without
            ''' calling the handler.
            ''' </summary>
            Public Shared Function GetArtwork(ByVal webSearchNotification As Windows.Forms.MethodInvoker, ByVal completionHandler As ArtworkNotificationDelegate) As Win32.SynchronisedBitmap
                Return RetrieveArtwork(Player.CurrentMedia, webSearchNotification, completionHandler, False, False, Nothing)
            End Function
            ''' <summary>
            ''' Same as the handler form, but asyncRetrieval tells the caller whether a worker
            ''' thread was started.
            ''' </summary>
            Public Shared Function GetArtworkAsync(ByVal webSearchNotification As Windows.Forms.MethodInvoker, ByVal completionHandler As ArtworkNotificationDelegate, ByRef asyncRetrieval As Boolean) As Win32.SynchronisedBitmap
                Return RetrieveArtwork(Player.CurrentMedia, webSearchNotification, completionHandler, False, False, asyncRetrieval)
            End Function
            ''' <summary>
            ''' Allows early notification, so completionHandler is also called synchronously when
            ''' the result is already known or nothing is playing.
            ''' </summary>
            Public Shared Sub RetrieveArtwork(ByVal webSearchNotification As Windows.Forms.MethodInvoker, ByVal completionHandler As ArtworkNotificationDelegate)
                RetrieveArtwork(Player.CurrentMedia, webSearchNotification, completionHandler, True, False, Nothing)
            End Sub
            ''' <summary>
            ''' Core dispatcher, run under startupLock. threadParams holds: file, web-search
            ''' notification, completion handler, the superseded thread list (set only for a new
            ''' request), and the context. Depending on whether the picture id changed, it replaces
            ''' the context, answers from a finished one, or starts a worker thread on the current
            ''' one.
            ''' </summary>
            Private Shared Function RetrieveArtwork(ByVal file As MediaFile, ByVal webSearchNotification As Windows.Forms.MethodInvoker, ByVal completionHandler As ArtworkNotificationDelegate, ByVal allowNotifyEarlyCompletion As Boolean, ByVal mustReturnResult As Boolean, ByRef asyncRetrieval As Boolean) As Win32.SynchronisedBitmap
                SyncLock startupLock
                    Dim threadParams() As Object = {file, webSearchNotification, completionHandler, Nothing, activeRequest}
                    asyncRetrieval = False
                    Dim notifyEarlyCompletion As Boolean = completionHandler IsNot Nothing AndAlso allowNotifyEarlyCompletion AndAlso Not mustReturnResult
                    ' No current media: rotation stops, any retrieval is aborted, and the handler
                    ' (if early notification is allowed) is told there is no picture.
                    If file Is Nothing Then
                        rotationTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        AbortRetrieval()
                        If notifyEarlyCompletion Then completionHandler(file, Nothing, False)
                        Return Nothing
                    End If

                    ' A different picture id replaces the context. The old one is disposed, the
                    ' number is bumped, and rotation restarts at picture 0.
                    If String.Compare(GetPictureId(file), cachedAlbumPictureId, StringComparison.OrdinalIgnoreCase) <> 0 Then
                        rotationTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                        If activeRequest IsNot Nothing Then activeRequest.Dispose()
                        latestRequestNumber += 1
                        cachedPictureIndex = 0
                        activeRequest = New WebQueryContext With {.Id = latestRequestNumber, .SourceFile = file}
                        cachedAlbumPictureId = GetPictureId(file)
                        ' The superseded threads are handed to the new worker, which aborts them,
                        ' while the new list collects this request's threads.
                        threadParams(3) = threadList
                        threadParams(4) = activeRequest
                        threadList = New List(Of Threading.Thread)
                        Dim pictureNow As Win32.SynchronisedBitmap = Nothing
                        ' The synchronous path finishes the context itself with a local image, so
                        ' no worker thread is started.
                        If mustReturnResult AndAlso TryFindPrimaryPicture(file, pictureNow) Then
                            activeRequest.Image = pictureNow
                            activeRequest.Completed = True
                            activeRequest.ResultsFromWeb = False
                            If MusicBee.Settings.GuiSettings.RotateCoverArt Then
                                rotationTimer.Change(rotationInterval, rotationInterval)
                            End If
                            Return activeRequest.Image
                        End If
                    Else
                        If activeRequest Is Nothing Then
                            If notifyEarlyCompletion Then completionHandler(file, Nothing, False)
                            Return Nothing
                        ElseIf activeRequest.Completed Then
                            If notifyEarlyCompletion Then completionHandler(file, activeRequest.Image, activeRequest.ResultsFromWeb)
                            Return activeRequest.Image
                        ElseIf mustReturnResult AndAlso completionHandler Is Nothing Then
                            Return Nothing
                        End If
                    End If

                    ' Otherwise a worker is started. For an existing context it waits on
                    ' RetrieveLock, finds it completed, and only delivers this caller's
                    ' notification.
                    asyncRetrieval = True
                    Dim thread As New Threading.Thread(New Threading.ParameterizedThreadStart(AddressOf RetrieveArtwork))
                    thread.IsBackground = True
                    threadList.Add(thread)
                    thread.Start(threadParams)

                End SyncLock
                Return Nothing
            End Function
            ''' <summary>
            ''' Worker body. The first thread for a context does the lookup and any web query under
            ''' RetrieveLock; later threads skip the work. Only a thread whose context is still the
            ''' latest calls back. Every exception is swallowed so the background thread ends
            ''' quietly.
            ''' </summary>
            Private Shared Sub RetrieveArtwork(ByVal parameters As Object)
                Try
                    Dim selectedFile As MediaFile
                    Dim notificationcallback As Windows.Forms.MethodInvoker
                    Dim completionCallback As ArtworkNotificationDelegate
                    Dim threadList As List(Of Threading.Thread)
                    Dim requestContext As WebQueryContext
                    Dim threadParams() As Object = CType(parameters, Object())
                    selectedFile = CType(threadParams(0), MediaFile)
                    notificationcallback = CType(threadParams(1), Windows.Forms.MethodInvoker)
                    completionCallback = CType(threadParams(2), ArtworkNotificationDelegate)
                    threadList = CType(threadParams(3), List(Of Threading.Thread))
                    requestContext = CType(threadParams(4), WebQueryContext)
                    Dim newRetrieval As Boolean

                    ' Aborts superseded threads from the end of the old list down to index 1. A
                    ' thread that joins an existing context gets no list instead; if that
                    ' context's web search is already running, it fires the notification at once
                    ' so its caller can show that state.
                    If threadList IsNot Nothing Then
                        For i As Integer = threadList.Count - 1 To 1 Step -1
                            If threadList(i).IsAlive Then threadList(i).Abort()
                        Next
                    ElseIf requestContext.WebSearchInProgress AndAlso notificationcallback IsNot Nothing Then
                        notificationcallback()
                    End If

                    Dim selectedFilesUpdated As List(Of MediaFile) = Nothing
                    ' Completed is checked under the lock, so exactly one thread per context does
                    ' the lookup.
                    SyncLock requestContext.RetrieveLock
                        newRetrieval = Not requestContext.Completed
                        If newRetrieval Then
                            Dim pictureNow As Win32.SynchronisedBitmap = Nothing
                            Try
                                TryFindPrimaryPicture(selectedFile, pictureNow)
                                If pictureNow Is Nothing AndAlso selectedFile.Artwork.Count > 0 Then
                                    If selectedFile.Url.Scheme = UrlScheme.Web AndAlso Not selectedFile.Artwork(0).LinkedFileUrl.IsEmpty Then
                                        pictureNow = Win32.SynchronisedBitmap.CreateFromUrl(selectedFile.Artwork(0).LinkedFileUrl)
                                    End If
                                End If
                            Catch
                                pictureNow = Nothing
                            End Try
                            ' A web search runs when no local picture was found (or always for
                            ' radio stations), automatic download is on, the album artist is set,
                            ' and either the album or the title is set.
                            requestContext.WebSearchInProgress = ((pictureNow Is Nothing OrElse selectedFile.IsRadioStation) AndAlso MusicBee.Settings.TaggingSettings.Artwork.AutoDownloadCovers AndAlso selectedFile(TagCode.AlbumArtist).Length > 0 AndAlso (selectedFile.AlbumHasValue OrElse selectedFile.TagHasValue(TagCode.Title)))
                            If requestContext.WebSearchInProgress Then
                                Try
                                    If notificationcallback IsNot Nothing Then notificationcallback()

                                    ' Streams are queried by search artist and title. Other files
                                    ' use the full-file query, which can also save the cover.
                                    If selectedFile.IsRadioStation OrElse selectedFile.IsContinuousStream Then
                                        If selectedFile.TagHasValue(TagCode.Artist) AndAlso selectedFile.TagHasValue(TagCode.Title) Then
                                            Dim imageData As BufferedData = WebServices.ArtworkQuery.GetArtwork(selectedFile.GetSearchArtist, selectedFile(TagCode.Title), True)
                                            If imageData.Value IsNot Nothing Then
                                                pictureNow = Win32.SynchronisedBitmap.CreateFromImage(imageData, False)
                                            End If
                                        End If
                                    Else
                                        Dim webResults As ArtworkInformation = WebServices.ArtworkQuery.GetArtwork(selectedFile, True, Nothing, Nothing)
                                        If webResults IsNot Nothing Then
                                            requestContext.ResultsFromWeb = True
                                            pictureNow = Win32.SynchronisedBitmap.CreateFromImage(webResults.ImageData, True)
                                            ' With auto-save on, the downloaded cover is saved to
                                            ' this file and to every other library file of the
                                            ' same album that has no artwork. The UI is notified
                                            ' later, outside RetrieveLock.
                                            If MusicBee.Settings.TaggingSettings.Artwork.AutoSaveDownloadedCovers AndAlso selectedFile.Storage.IsMassStorageDevice Then
                                                selectedFilesUpdated = New List(Of MediaFile)
                                                selectedFilesUpdated.Add(selectedFile)
                                                If selectedFile.AlbumHasValue Then
                                                    For Each additional As MediaFile In Library.GetFiles(New Query(New QueryCondition(TagCode.AlbumUniqueId, selectedFile.AlbumUniqueId.ToString)), False)
                                                        If additional.Url <> selectedFile.Url AndAlso additional.Artwork.Count = 0 Then
                                                            selectedFilesUpdated.Add(additional)
                                                        End If
                                                    Next
                                                End If
                                                Dim picture As New Picture(PictureCategory.AlbumCover, webResults.ImageData)
                                                ArtworkHelper.SetSaveArtworkToInformation(selectedFile, picture)
                                                ArtworkHelper.SaveArtwork(selectedFilesUpdated, picture, 0, True, False)
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                                ' Cleared whatever the outcome, so threads joining later do not
                                ' fire the searching notification.
                                requestContext.WebSearchInProgress = False
                            End If
                            requestContext.Results = pictureNow
                            requestContext.Completed = True
                        End If
                    End SyncLock

                    If selectedFilesUpdated IsNot Nothing Then
                        Try
                            ' The file-update notification is marshalled through
                            ' MusicBeeApplication.Invoke, and any failure is ignored.
                            MusicBeeApplication.Invoke(New Windows.Forms.MethodInvoker(Sub() MusicBeeApplication.OnNotifyFilesUpdated(selectedFilesUpdated, TagCode.Artwork, False)))
                        Catch
                        End Try
                    End If
                    ' A thread whose request has been superseded or aborted stays silent.
                    If (requestContext.Id = latestRequestNumber) Then
                        If completionCallback IsNot Nothing Then
                            Try
                                completionCallback(selectedFile, requestContext.Image, requestContext.ResultsFromWeb)
                            Catch ex As Exception
                            End Try
                        End If
                        ' Only the thread that did the lookup restarts rotation, notifies
                        ' CdArtDisplay and cleans up temp files; joining threads only call back.
                        If newRetrieval Then
                            If MusicBee.Settings.GuiSettings.RotateCoverArt Then
                                rotationTimer.Change(rotationInterval, rotationInterval)
                            End If
                            If MusicBee.Settings.ServicesConfiguration.CdArtDisplay.Enabled AndAlso requestContext.Image IsNot Nothing Then
                                CdArtDisplay.NotifyNewArtwork(selectedFile, requestContext.Image)
                            End If
                            ' Deletes temp files registered before the previous cleanup, keeping
                            ' any that fail to delete, then records the current count. For
                            ' example, with a previous count of 3 and 5 entries now, entries 2, 1
                            ' and 0 are deleted and the new count is 2.
                            SyncLock cachedPictureLock
                                For i As Integer = lastCachedPictureCount - 1 To 0 Step -1
                                    If Win32.NativeIO.File.Delete(cachedPictureUrls(i), True) Then
                                        cachedPictureUrls.RemoveAt(i)
                                    End If
                                Next
                                lastCachedPictureCount = cachedPictureUrls.Count
                            End SyncLock
                        End If
                    End If
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' Compares the url with the current picture id. When they match, the retrieval is
            ''' aborted and rotation stops, so the next request reloads the picture.
            ''' </summary>
            Public Shared Sub ResetArtwork(ByVal pictureUrl As Url)
                SyncLock startupLock
                    If (pictureUrl = cachedAlbumPictureId) Then
                        AbortRetrieval()
                        rotationTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                    End If
                End SyncLock
            End Sub
            ''' <summary>
            ''' Acts only when the active request is for this file. An unfinished request is
            ''' aborted. A finished one is disposed and, when reload is set, refilled from local
            ''' sources only, without a web query.
            ''' </summary>
            Public Shared Sub ResetArtwork(ByVal file As MediaFile, Optional ByVal reload As Boolean = True)
                Dim requestContext As WebQueryContext
                SyncLock startupLock
                    requestContext = activeRequest
                    If requestContext Is Nothing OrElse requestContext.SourceFile.UniqueIdentifier <> file.UniqueIdentifier Then
                        Return
                    Else
                        If Not requestContext.Completed Then
                            AbortRetrieval()
                            Return
                        End If
                    End If
                End SyncLock
                ' Runs outside startupLock but inside the context's RetrieveLock, so any worker
                ' still holding that lock finishes first.
                SyncLock requestContext.RetrieveLock
                    requestContext.Dispose()
                    If reload Then
                        Dim pictures As Win32.SynchronisedBitmap = Nothing
                        TryFindPrimaryPicture(file, pictures)
                        requestContext.Results = pictures
                        requestContext.Completed = True
                    End If
                End SyncLock
            End Sub

            ''' <summary>
            ''' A size is reported only once the request has finished with an image; the text
            ''' describes the picture at the current rotation index.
            ''' </summary>
            Public Shared Function GetPictureInformation() As String
                Dim file As MediaFile = Nothing
                Dim size As Size = Nothing
                SyncLock startupLock
                    If activeRequest IsNot Nothing Then
                        file = activeRequest.SourceFile
                        If activeRequest.Completed AndAlso activeRequest.Image IsNot Nothing Then
                            size = activeRequest.Image.Size
                        End If
                    End If
                    Return GetPictureInformationText(file, cachedPictureIndex, size)
                End SyncLock
            End Function

            ''' <summary>
            ''' The timer keeps firing while paused or when rotation is off in the settings; the
            ''' picture only advances while playing with rotation on.
            ''' </summary>
            Private Shared Sub rotationTimer_Tick(ByVal state As Object)
                If MusicBee.Settings.GuiSettings.RotateCoverArt AndAlso Player.PlayState = PlayState.Playing Then
                    RotatePicture(False)
                End If
            End Sub
            ''' <summary>
            ''' Stopping playback resets the picture to the first one.
            ''' </summary>
            Private Shared Sub MediaPlayManager_PlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState)
                If newState = PlayState.Stopped Then
                    RotatePicture(True)
                End If
            End Sub
            ''' <summary>
            ''' Works only when the file has more than one picture. reset returns early if already
            ''' on picture 0, so no event fires. Otherwise the index advances cyclically: with 3
            ''' pictures, index 2 wraps to 0. The old image is disposed before the new one replaces
            ''' it, and PictureRotated is raised inside startupLock.
            ''' </summary>
            Private Shared Sub RotatePicture(ByVal reset As Boolean)
                Try
                    Dim file As MediaFile
                    SyncLock startupLock
                        If activeRequest IsNot Nothing Then
                            file = activeRequest.SourceFile
                            If file IsNot Nothing AndAlso file.Artwork.Count > 1 Then
                                If reset Then
                                    If cachedPictureIndex = 0 Then Return
                                    cachedPictureIndex = 0
                                Else
                                    cachedPictureIndex += 1
                                    If cachedPictureIndex >= file.Artwork.Count Then
                                        cachedPictureIndex = 0
                                    End If
                                End If
                                Dim bitmap As Bitmap = Nothing
                                Try
                                    Dim pictures As List(Of Picture) = file.GetPictures
                                    If cachedPictureIndex < pictures.Count Then
                                        bitmap = pictures(cachedPictureIndex).ToBitmap
                                    End If
                                Catch
                                    bitmap = Nothing
                                End Try
                                If bitmap IsNot Nothing Then
                                    If activeRequest.Image IsNot Nothing Then activeRequest.Image.Dispose()
                                    activeRequest.Image = Win32.SynchronisedBitmap.CreateFromImage(bitmap)
                                    RaiseEvent PictureRotated(cachedPictureIndex, activeRequest.Image)
                                End If
                            End If
                        End If
                    End SyncLock
                Catch ex As Exception
                End Try
            End Sub

        End Class

        ''' <summary>
        ''' Persistent table of picture properties: a hash of the first bytes, encoding, size,
        ''' dimensions and modified date. A linked picture is keyed by its file url; an embedded one
        ''' by the track url plus "#index#". CheckForUpdates refreshes entries and a background task
        ''' saves them to ArtworkInfo.dat under the application data path.
        ''' </summary>
        Public Class ProperitesCache

            ''' <summary>
            ''' Nothing until Initialise runs. The dictionary instance is also the lock object for
            ''' both collections.
            ''' </summary>
            Private Shared artworkLookup As Dictionary(Of Url, ArtworkPropertiesData)
            ''' <summary>
            ''' Keys already checked this session, so each picture is examined once; the stale-entry
            ''' cleanup also skips these keys.
            ''' </summary>
            Private Shared ReadOnly artworkProcessedUrls As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            Private Shared artworkLookupSaveRequired As Boolean = False
            Private Shared artworkLookupCleaned As Boolean = False
            Private Shared artworkCacheUrl As Url = FileLocation.BuildUrl(MusicBee.Settings.EnvironmentSettings.ApplicationDataPath, "ArtworkInfo.dat")

            Public Shared Sub Dispose()
                SaveArtworkProperties()
            End Sub

            ''' <summary>
            ''' Loads the file once. Layout: Int32 version (ignored), Int32 count, then per record a
            ''' string key, Int32 hash, byte encoding, Int32 size, UInt32 dimensions, Int64 binary
            ''' date, and an Int16 count of extra bytes to skip. A read error stops loading but
            ''' keeps the records already read.
            ''' </summary>
            Private Shared Sub Initialise()
                If artworkLookup IsNot Nothing Then Return
                artworkLookup = New Dictionary(Of Url, ArtworkPropertiesData)(UrlComparer.OrdinalIgnoreCase)
                Try
                    Try
                    Finally
                        Using artworkInfoFile As IO.FileStream = Win32.NativeIO.File.OpenReadStream(artworkCacheUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, True)
                            If artworkInfoFile IsNot Nothing Then
                                Using br As New IO.BinaryReader(artworkInfoFile)
                                    br.ReadInt32() ' version
                                    ' The upper bound is read once when the For starts, so the
                                    ' record count is consumed before the first record.
                                    For i As Integer = 0 To br.ReadInt32 - 1
                                        Dim key As New Url(br.ReadString)
                                        Dim item As ArtworkPropertiesData = Nothing
                                        item.Hash = br.ReadInt32
                                        item.Encoding = CType(br.ReadByte, ImageEncoding)
                                        item.FileSize = br.ReadInt32
                                        item.PictureDimensionsValue = br.ReadUInt32
                                        item.DateModified = Date.FromBinary(br.ReadInt64)
                                        artworkLookup.Add(key, item)
                                        ' SaveArtworkProperties writes 0 here, and the reader
                                        ' skips that many bytes.
                                        Dim length As Integer = br.ReadInt16
                                        While length > 0
                                            br.ReadByte()
                                            length -= 1
                                        End While
                                    Next
                                End Using
                            End If
                        End Using
                    End Try
                Catch ex As Exception
                End Try
            End Sub

            Private Shared Function IsProcessed(ByVal url As Url) As Boolean
                SyncLock artworkLookup
                    Return artworkProcessedUrls.Contains(url)
                End SyncLock
            End Function

            Private Shared Function TryGetLookup(ByVal url As Url, ByRef info As ArtworkPropertiesData) As Boolean
                SyncLock artworkLookup
                    Return artworkLookup.TryGetValue(url, info)
                End SyncLock
            End Function

            Private Shared Sub MarkProcessed(ByVal url As Url)
                SyncLock artworkLookup
                    artworkProcessedUrls.Add(url)
                End SyncLock
            End Sub

            ''' <summary>
            ''' For each mass-storage file with artwork, checks every picture once per session. A
            ''' new picture is read in full; a known one is read again only when its date is newer.
            ''' Linked files compare their own date, embedded pictures the track's date. On the
            ''' first call a background task then removes records whose files no longer exist, and
            ''' saves when anything changed.
            ''' </summary>
            Public Shared Sub CheckForUpdates(ByVal files As MediaFile())
                Dim pictureData As BufferedData
                Dim info As ArtworkPropertiesData
                Dim cachePictures As Windows.Forms.MethodInvoker
                Dim modifyDate As Date
                Dim lookupUrl As Url
                Dim existing() As Url
                Initialise()
                ' Sums byte values. Data longer than 2048 bytes sums indexes 0 to 2048; shorter
                ' data sums every byte, so 10 bytes gives length 9 and indexes 0 to 9.
                cachePictures = Sub()
                                    Dim length As Integer = If(pictureData.Length > 2048, 2048, pictureData.Length - 1)
                                    Dim hash As Integer = 0
                                    For i As Integer = 0 To length
                                        hash = hash + pictureData.Value(i)
                                    Next
                                    info.Hash = hash
                                End Sub
                ' Builds a fresh record from pictureData and lookupUrl, which the caller must set
                ' first. Missing data gets the Invalid encoding. An Unknown encoding falls back to
                ' the extension of lookupUrl. The record is added with Add, so it is only called
                ' when no record exists for that key.
                Dim readPictureData As Windows.Forms.MethodInvoker = Sub()
                                                                         info = Nothing
                                                                         cachePictures()
                                                                         If pictureData.IsNothing Then
                                                                             info.Encoding = ImageEncoding.Invalid
                                                                         Else
                                                                             info.Encoding = ImagingHelper.GetImageEncoding(pictureData)
                                                                             info.PictureDimensions = ImagingHelper.GetImageSize(pictureData, True)
                                                                             info.FileSize = pictureData.Length
                                                                             info.DateModified = modifyDate
                                                                             ' Drops the reference to the picture bytes once the
                                                                             ' record is filled.
                                                                             pictureData = Nothing
                                                                             If info.Encoding = ImageEncoding.Unknown Then
                                                                                 Select Case lookupUrl.FilenameExtension.ToLower
                                                                                     Case ".png"
                                                                                         info.Encoding = ImageEncoding.Png
                                                                                     Case ".jpg", ".jpeg"
                                                                                         info.Encoding = ImageEncoding.Jpeg
                                                                                     Case ".bmp"
                                                                                         info.Encoding = ImageEncoding.Bmp
                                                                                     Case ".gif"
                                                                                         info.Encoding = ImageEncoding.Gif
                                                                                 End Select
                                                                             End If
                                                                         End If
                                                                         Try
                                                                         Finally
                                                                             artworkLookupSaveRequired = True
                                                                             SyncLock artworkLookup
                                                                                 artworkLookup.Add(lookupUrl, info)
                                                                                 artworkProcessedUrls.Add(lookupUrl)
                                                                             End SyncLock
                                                                         End Try
                                                                     End Sub
                ' Keys are copied once, before this call adds or processes anything, for the
                ' background cleanup; they are not copied again after the cleanup has run.
                If Not artworkLookupCleaned Then
                    SyncLock artworkLookup
                        existing = New Url(artworkLookup.Count - 1) {}
                        artworkLookup.Keys.CopyTo(existing, 0)
                    End SyncLock
                End If
                Dim ticks As Long = Date.UtcNow.Ticks
                For i As Integer = 0 To files.Length - 1
                    Dim file As MediaFile = files(i)
                    If file.Storage.IsMassStorageDevice AndAlso file.Artwork.Count <> 0 Then
                        ' Ticks are 100 ns, so 1,500,000 ticks limits status-text updates to one
                        ' every 150 ms.
                        If Date.UtcNow.Ticks - ticks > 1500000 Then
                            MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("ArtA.msg.Proc0of1", "Processing {0} of {1}..."), i + 1, files.Length)
                            ticks = Date.UtcNow.Ticks
                        End If
                        Dim existingPictures As List(Of Picture) = Nothing
                        For j As Integer = 0 To file.Artwork.Count - 1
                            Dim pictureInfo As PictureInformation = file.Artwork(j)
                            If pictureInfo.LinkToFile Then
                                Dim url As Url = pictureInfo.GetLinkedFileUrl(file)
                                ' The lambdas read lookupUrl, so it must be set before
                                ' readPictureData runs.
                                lookupUrl = url
                                If Not IsProcessed(url) Then
                                    Dim lookupFile As FileInfo = Win32.NativeIO.File.GetFileInformation(url)
                                    If Not TryGetLookup(url, info) Then
                                        Try
                                            modifyDate = lookupFile.DateModified
                                            pictureData = ImagingHelper.GetData(url)
                                        Catch ex As IO.IOException
                                            pictureData = Nothing
                                            modifyDate = Nothing
                                        End Try
                                        readPictureData.Invoke()
                                    Else
                                        ' Only a newer modified date triggers a reread. In this
                                        ' branch the stored encoding is kept and the size comes
                                        ' from the file length.
                                        If lookupFile.DateModified > info.DateModified Then
                                            info.DateModified = lookupFile.DateModified
                                            info.FileSize = CInt(lookupFile.Length)
                                            pictureData = ImagingHelper.GetData(url)
                                            cachePictures.Invoke()
                                            info.PictureDimensions = ImagingHelper.GetImageSize(pictureData, True)
                                            pictureData = Nothing
                                            Try
                                            Finally
                                                artworkLookupSaveRequired = True
                                                SyncLock artworkLookup
                                                    artworkLookup(url) = info
                                                    artworkProcessedUrls.Add(url)
                                                End SyncLock
                                            End Try
                                        Else
                                            MarkProcessed(url)
                                        End If
                                    End If
                                End If
                            Else
                                ' Embedded pictures are keyed as the track url plus "#j#". For
                                ' example, picture 1 of "song.mp3" becomes "song.mp3#1#".
                                Dim lookupKey As String = file.Url & "#"c & j & "#"c
                                lookupUrl = lookupKey
                                If Not TryGetLookup(lookupKey, info) Then
                                    ' Pictures are loaded once per track, on first need. An IO
                                    ' failure substitutes one empty Picture per artwork entry, so
                                    ' the index checks below still line up.
                                    If existingPictures Is Nothing Then
                                        Try
                                            existingPictures = file.GetPictures
                                        Catch ex As IO.IOException
                                            existingPictures = New List(Of Picture)
                                            For k As Integer = 0 To file.Artwork.Count - 1
                                                existingPictures.Add(New Picture)
                                            Next
                                        End Try
                                    End If
                                    If j < existingPictures.Count Then
                                        pictureData = existingPictures(j).Data
                                        modifyDate = file.DateModified
                                        readPictureData.Invoke()
                                    Else
                                        MarkProcessed(lookupKey)
                                    End If
                                Else
                                    If file.DateModified > info.DateModified Then
                                        If existingPictures Is Nothing Then
                                            existingPictures = file.GetPictures
                                        End If
                                        ' The picture no longer exists at this index, so its
                                        ' record is removed and the key is marked processed.
                                        If j >= existingPictures.Count Then
                                            Try
                                            Finally
                                                artworkLookupSaveRequired = True
                                                SyncLock artworkLookup
                                                    artworkLookup.Remove(lookupKey)
                                                    artworkProcessedUrls.Add(lookupKey)
                                                End SyncLock
                                            End Try
                                        Else
                                            pictureData = existingPictures(j).Data
                                            cachePictures.Invoke()
                                            info.DateModified = file.DateModified
                                            info.FileSize = pictureData.Length
                                            info.PictureDimensions = ImagingHelper.GetImageSize(pictureData, True)
                                            info.Encoding = ImagingHelper.GetImageEncoding(pictureData)
                                            pictureData = Nothing
                                            Try
                                            Finally
                                                artworkLookupSaveRequired = True
                                                SyncLock artworkLookup
                                                    artworkLookup(lookupKey) = info
                                                    artworkProcessedUrls.Add(lookupKey)
                                                End SyncLock
                                            End Try
                                        End If
                                    Else
                                        MarkProcessed(lookupKey)
                                    End If
                                End If
                            End If
                        Next
                        existingPictures = Nothing
                    End If
                Next i
                If artworkLookupSaveRequired OrElse Not artworkLookupCleaned Then
                    ' The cleanup and save run on a thread-pool task so the caller is not delayed.
                    Threading.Tasks.Task.Factory.StartNew(Sub()
                                                              Try
                                                                  If Not artworkLookupCleaned Then
                                                                      artworkLookupCleaned = True
                                                                      For i As Integer = 0 To existing.Length - 1
                                                                          Dim artworkUrl As String = existing(i)
                                                                          If Not IsProcessed(artworkUrl) Then
                                                                              ' Embedded keys lose their "#j#" suffix before the
                                                                              ' existence check. The search starts before the
                                                                              ' final "#", so "song.mp3#1#" becomes "song.mp3".
                                                                              If artworkUrl.EndsWith("#") Then
                                                                                  Dim count As Integer = artworkUrl.LastIndexOf("#"c, artworkUrl.Length - 2)
                                                                                  artworkUrl = artworkUrl.Substring(0, count)
                                                                              End If
                                                                              If Not Win32.NativeIO.File.Exists(artworkUrl) Then
                                                                                  artworkLookupSaveRequired = True
                                                                                  SyncLock artworkLookup
                                                                                      artworkLookup.Remove(existing(i))
                                                                                  End SyncLock
                                                                              End If
                                                                          End If
                                                                      Next
                                                                      existing = Nothing
                                                                  End If
                                                                  SaveArtworkProperties()
                                                              Catch ex As Exception
                                                              End Try
                                                          End Sub)
                End If
            End Sub

            ''' <summary>
            ''' Rewrites the whole file under the lookup lock, clearing the dirty flag first so
            ''' changes made after the lock is released mark it dirty again.
            ''' </summary>
            Private Shared Sub SaveArtworkProperties()
                If Not artworkLookupSaveRequired Then Return
                Try
                Finally
                    SyncLock artworkLookup
                    artworkLookupSaveRequired = False
                    Using artworkInfoFile As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(artworkCacheUrl, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, True)
                        If artworkInfoFile IsNot Nothing Then
                            Using bw As New IO.BinaryWriter(artworkInfoFile)
                                bw.Write(1) 'version
                                bw.Write(artworkLookup.Count)
                                For Each item As KeyValuePair(Of Url, ArtworkPropertiesData) In artworkLookup
                                    bw.Write(CStr(item.Key))
                                    bw.Write(item.Value.Hash)
                                    bw.Write(CByte(item.Value.Encoding))
                                    bw.Write(item.Value.FileSize)
                                    bw.Write(item.Value.PictureDimensionsValue)
                                    bw.Write(item.Value.DateModified.ToBinary)
                                    ' Zero extra bytes, matching the skip count that Initialise
                                    ' reads.
                                    bw.Write(CType(0, Short))
                                Next
                            End Using
                        End If
                    End Using
                    End SyncLock
                End Try
            End Sub

            ''' <summary>
            ''' Removes the record and processed mark for each file's primary picture, so the next
            ''' CheckForUpdates rereads it. Nothing happens before the table is loaded or before
            ''' anything has been processed this session.
            ''' </summary>
            Public Shared Sub RefreshFiles(ByVal files As IList(Of MediaFile))
                If files Is Nothing OrElse artworkLookup Is Nothing OrElse artworkProcessedUrls.Count = 0 Then Return
                For Each file As MediaFile In files
                    If file.Artwork.Count > 0 Then
                        Dim artworkUrl As Url = GetPrimaryArtworkLinkedFileUrl(file)
                        SyncLock artworkLookup
                            artworkLookup.Remove(artworkUrl)
                            artworkProcessedUrls.Remove(artworkUrl)
                        End SyncLock
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Looks up the record for the file's first picture, using the same key as
            ''' CheckForUpdates.
            ''' </summary>
            Public Shared Function TryGetPrimaryArtworkProperties(ByVal file As MediaFile, ByRef artworkData As ArtworkPropertiesData) As Boolean
                SyncLock artworkLookup
                    Return artworkLookup.TryGetValue(GetPrimaryArtworkLinkedFileUrl(file), artworkData)
                End SyncLock
            End Function

            ''' <summary>
            ''' An embedded primary picture uses the "#0#" key, matching the form CheckForUpdates
            ''' builds for index 0.
            ''' </summary>
            Private Shared Function GetPrimaryArtworkLinkedFileUrl(ByVal file As MediaFile) As Url
                Dim pictureInfo As PictureInformation = file.Artwork(0)
                If Not pictureInfo.LinkToFile Then
                    Return CType(file.Url & "#0#", Url)
                Else
                    Return pictureInfo.GetLinkedFileUrl(file)
                End If
            End Function
        End Class

        ''' <summary>
        ''' Disk cache of picture copies under AlbumCoversCachePath, named from hashes of the source
        ''' url. ".dat" holds the full picture, ".png" the small size and ".jpg" the medium size.
        ''' cachedThumbPictureUrls mirrors the directory and is loaded lazily. pendingThumbPictures
        ''' holds data still being written, so readers use it from memory. fileSaveLock lets one
        ''' writer per url proceed.
        ''' </summary>
        Public Class ThumbCache

            Private Shared thumbPictureCacheLoaded As Boolean = False
            Private Shared ReadOnly cachedThumbPictureUrls As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)
            Private Shared ReadOnly pendingThumbPictures As New Dictionary(Of Url, BufferedData)(UrlComparer.OrdinalIgnoreCase)
            Private Shared ReadOnly fileSaveLock As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

            ''' <summary>
            ''' Three modes: smallPicturesOnly deletes every .png and reloads the set;
            ''' emptyPicturesOnly deletes zero-length files and reloads; neither deletes the whole
            ''' directory. After a full delete the set is left empty and unloaded, so the next
            ''' lookup reloads it.
            ''' </summary>
            Public Shared Sub ClearCache(ByVal smallPicturesOnly As Boolean, Optional ByVal emptyPicturesOnly As Boolean = False)
                Try
                    SyncLock cachedThumbPictureUrls
                        thumbPictureCacheLoaded = False
                        cachedThumbPictureUrls.Clear()

                        If smallPicturesOnly Then
                            For Each pictureFile As Url In Win32.NativeIO.Directory.GetUrls(ResourceCacheManager.AlbumCoversCachePath, "*.png", Win32.DirectorySearchOption.AllDirectories, True)
                                Win32.NativeIO.File.Delete(pictureFile, True)
                            Next
                            LoadCachedPictureUrls()
                        ElseIf Not emptyPicturesOnly Then
                            Win32.NativeIO.Directory.Delete(ResourceCacheManager.AlbumCoversCachePath, True, False)
                        Else
                            For Each pictureFile As DirectoryFileInfo In Win32.NativeIO.Directory.GetFiles(ResourceCacheManager.AlbumCoversCachePath, "*.*", Win32.DirectorySearchOption.AllDirectories, True)
                                If pictureFile.Length = 0 Then
                                    Win32.NativeIO.File.Delete(pictureFile.Url, True)
                                End If
                            Next
                            LoadCachedPictureUrls()
                        End If
                    End SyncLock
                Catch
                End Try
            End Sub

            ''' <summary>
            ''' Deletes every small .png copy except those belonging to the given files, then
            ''' reloads the set from disk.
            ''' </summary>
            Public Shared Sub ClearCache(ByVal excludeFiles As IEnumerable(Of MediaFile))
                Dim filesToKeep As New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

                For Each file As MediaFile In excludeFiles
                    Dim sourceUrl As Url = GetSourcePictureUrl(file)
                    If Not sourceUrl.IsEmpty Then
                        Dim targetUrl As Url = GetTargetPictureUrl(sourceUrl)
                        ' The small copy shares the .dat name with only the extension changed.
                        targetUrl.FilenameExtension = ".png"
                        filesToKeep.Add(targetUrl)
                    End If
                Next

                For Each pictureFile As Url In Win32.NativeIO.Directory.GetUrls(ResourceCacheManager.AlbumCoversCachePath, "*.png", Win32.DirectorySearchOption.AllDirectories, True)
                    If Not filesToKeep.Contains(pictureFile) Then
                        Win32.NativeIO.File.Delete(pictureFile, True)
                    End If
                Next

                SyncLock cachedThumbPictureUrls
                    thumbPictureCacheLoaded = False
                    cachedThumbPictureUrls.Clear()
                    LoadCachedPictureUrls()
                End SyncLock
            End Sub

            ''' <summary>
            ''' Callers hold the lock on cachedThumbPictureUrls. The directory is read once until
            ''' something resets thumbPictureCacheLoaded.
            ''' </summary>
            Private Shared Sub LoadCachedPictureUrls()
                If thumbPictureCacheLoaded Then Return
                thumbPictureCacheLoaded = True
                For Each pictureUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(ResourceCacheManager.AlbumCoversCachePath, "*.*", Win32.DirectorySearchOption.AllDirectories, False)
                    cachedThumbPictureUrls.Add(pictureUrl)
                Next
            End Sub

            Private Shared Function PictureIsCached(ByVal url As Url) As Boolean
                SyncLock cachedThumbPictureUrls
                    LoadCachedPictureUrls()
                    Return cachedThumbPictureUrls.Contains(url)
                End SyncLock
            End Function

            ''' <summary>
            ''' Returns data that another call is still writing, so a reader does not open a
            ''' half-written file.
            ''' </summary>
            Private Shared Function TryGetPendingPictureData(ByVal url As Url, ByRef imageData As BufferedData) As Boolean
                SyncLock cachedThumbPictureUrls
                    If pendingThumbPictures.TryGetValue(url, imageData) Then
                        Return True
                    End If
                End SyncLock
                Return False
            End Function

            ''' <summary>
            ''' The size picks the extension: Small is .png, Medium is .jpg, and Large keeps .dat.
            ''' </summary>
            Public Shared Function IsPictureCached(ByVal file As MediaFile, ByVal pictureSize As PictureSize) As Boolean
                Dim sourceUrl As Url = GetSourcePictureUrl(file)
                If Not sourceUrl.IsEmpty Then
                    Dim targetUrl As Url = GetTargetPictureUrl(sourceUrl)
                    Select Case pictureSize
                        Case PictureSize.Small
                            targetUrl.FilenameExtension = ".png"
                        Case PictureSize.Medium
                            targetUrl.FilenameExtension = ".jpg"
                    End Select
                    Return PictureIsCached(targetUrl)
                End If
                Return False
            End Function
            ''' <summary>
            ''' A source in the temp area is loaded directly and not cached. Otherwise lookups go
            ''' in-memory pending data first, then the cached file, then a new copy is generated,
            ''' but only for files with Opened status.
            ''' </summary>
            Public Shared Function GetPicture(ByVal file As MediaFile, ByVal pictureSize As PictureSize) As Bitmap
                Try
                    Dim sourceUrl As Url = GetSourcePictureUrl(file)
                    If Not sourceUrl.IsEmpty Then
                        If FileLocation.IsTempUrl(sourceUrl) Then
                            Return ImagingHelper.CreateBitmapFromFile(sourceUrl)
                        Else
                            Dim targetUrl As Url = GetTargetPictureUrl(sourceUrl)

                            Dim verifyUrl As Url = targetUrl
                            Select Case pictureSize
                                Case PictureSize.Small
                                    verifyUrl.FilenameExtension = ".png"
                                Case PictureSize.Medium
                                    verifyUrl.FilenameExtension = ".jpg"
                            End Select

                            Dim imagedata As BufferedData
                            If TryGetPendingPictureData(verifyUrl, imagedata) Then
                                Return ImagingHelper.GetBitmap(imagedata)
                            ElseIf PictureIsCached(verifyUrl) Then
                                Return ImagingHelper.CreateBitmapFromFile(verifyUrl)
                            ElseIf file.Status = MediaFileStatus.Opened Then
                                ' The .dat url is passed on, because SavePicture derives the .png
                                ' and .jpg names from it.
                                Return ImagingHelper.GetBitmap(SavePicture(file, targetUrl, pictureSize))
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
                Return Nothing
            End Function

            ''' <summary>
            ''' If writing fails with an IOException, the existing cached file is read instead, when
            ''' the set lists it.
            ''' </summary>
            Public Shared Function SavePicture(ByVal file As MediaFile, ByVal pictureSize As PictureSize) As BufferedData
                Try
                    Dim sourceUrl As Url = GetSourcePictureUrl(file)
                    If Not sourceUrl.IsEmpty Then
                        Dim targetUrl As Url = GetTargetPictureUrl(sourceUrl)
                        Try
                            Return SavePicture(file, targetUrl, pictureSize)
                        Catch ex As IO.IOException
                            If PictureIsCached(targetUrl) Then
                                Return ImagingHelper.GetData(targetUrl)
                            End If
                        End Try
                    End If
                Catch ex As Exception
                End Try
                Return Nothing
            End Function

            ''' <summary>
            ''' Gets the main data from pending data, else unsaved pending pictures, else the cached
            ''' .dat, else the file's primary picture. Only Large writes the .dat. Small makes a
            ''' square PNG of CachedArtworkImageSize, and Medium a JPEG fitting a DPI-scaled 350 by
            ''' 350. Entries that this call adds to pendingThumbPictures are removed in Finally.
            ''' </summary>
            Private Shared Function SavePicture(ByVal file As MediaFile, ByVal targetPictureUrl As Url, ByVal pictureSize As PictureSize) As BufferedData
                Dim smallUrl As Url = FileLocation.BuildUrl(targetPictureUrl.FolderPath, targetPictureUrl.FilenameWithoutExtension & ".png")
                Dim largeUrl As Url = FileLocation.BuildUrl(targetPictureUrl.FolderPath, targetPictureUrl.FilenameWithoutExtension & ".jpg")

                Dim smallImagePresent As Boolean
                Dim smallImageData As BufferedData = Nothing
                Dim largeImagePresent As Boolean
                Dim largeImageData As BufferedData = Nothing
                Dim mainImagePresent As Boolean
                Dim mainImageData As BufferedData = Nothing

                SyncLock cachedThumbPictureUrls
                    LoadCachedPictureUrls()
                    ' Data already pending for a url was produced by another call and is reused,
                    ' so that size is not generated again.
                    smallImagePresent = pendingThumbPictures.TryGetValue(smallUrl, smallImageData)
                    largeImagePresent = pendingThumbPictures.TryGetValue(largeUrl, largeImageData)
                    mainImagePresent = pendingThumbPictures.TryGetValue(targetPictureUrl, mainImageData)
                End SyncLock
                Dim smallImagePending As Boolean = False
                Dim largeImagePending As Boolean = False
                Dim mainImagePending As Boolean = False
                Try
                    If Not mainImagePresent Then
                        Dim pictures As List(Of Picture) = Nothing
                        ' Unsaved edits win over the stored picture. When no pending list exists,
                        ' the cached .dat copy is preferred to re-reading the media file.
                        If Not FileManager.TryGetPendingUnsavedFilePictures(file, pictures) Then
                            If Not PictureIsCached(targetPictureUrl) Then
                                mainImageData = file.GetPrimaryPictureData
                            Else
                                mainImageData = ImagingHelper.GetData(targetPictureUrl)
                            End If
                        ElseIf pictures.Count > 0 Then
                            mainImageData = pictures(0).Data
                        End If

                        SyncLock cachedThumbPictureUrls
                            If Not pendingThumbPictures.ContainsKey(targetPictureUrl) Then
                                mainImagePending = True
                                pendingThumbPictures.Add(targetPictureUrl, mainImageData)
                            End If
                        End SyncLock

                        ' When SetWaitFileSave returns False another call is writing this file;
                        ' this call skips the write but still returns the data.
                        If pictureSize = PictureSize.Large AndAlso SetWaitFileSave(targetPictureUrl) Then
                            Try
                                ImagingHelper.Save(mainImageData, targetPictureUrl)
                                SyncLock cachedThumbPictureUrls
                                    cachedThumbPictureUrls.Add(targetPictureUrl)
                                End SyncLock
                            Finally
                                ResetWaitFileSave(targetPictureUrl)
                            End Try
                        End If
                    End If

                    If pictureSize = PictureSize.Small AndAlso Not smallImagePresent Then
                        smallImageData = ImagingHelper.GetImageData(mainImageData, System.Drawing.Imaging.ImageFormat.Png, New Size(MusicBee.Settings.EnvironmentConfiguration.CachedArtworkImageSize, MusicBee.Settings.EnvironmentConfiguration.CachedArtworkImageSize))
                        SyncLock cachedThumbPictureUrls
                            If Not pendingThumbPictures.ContainsKey(smallUrl) Then
                                smallImagePending = True
                                pendingThumbPictures.Add(smallUrl, smallImageData)
                            End If
                        End SyncLock
                        If SetWaitFileSave(smallUrl) Then
                            Try
                                ImagingHelper.Save(smallImageData, smallUrl)
                                SyncLock cachedThumbPictureUrls
                                    cachedThumbPictureUrls.Add(smallUrl)
                                End SyncLock
                            Finally
                                ResetWaitFileSave(smallUrl)
                            End Try
                        End If
                    ElseIf pictureSize = PictureSize.Medium AndAlso Not largeImagePresent Then
                        largeImageData = ImagingHelper.GetImageData(mainImageData, System.Drawing.Imaging.ImageFormat.Jpeg, Display.GetDpiScaledSize(350, 350))
                        SyncLock cachedThumbPictureUrls
                            If Not pendingThumbPictures.ContainsKey(largeUrl) Then
                                largeImagePending = True
                                pendingThumbPictures.Add(largeUrl, largeImageData)
                            End If
                        End SyncLock
                        If SetWaitFileSave(largeUrl) Then
                            Try
                                ImagingHelper.Save(largeImageData, largeUrl)
                                SyncLock cachedThumbPictureUrls
                                    cachedThumbPictureUrls.Add(largeUrl)
                                End SyncLock
                            Finally
                                ResetWaitFileSave(largeUrl)
                            End Try
                        End If
                    End If

                    ' Finally runs after this return, so pending entries stay visible until the
                    ' data is handed back.
                    Select Case pictureSize
                        Case PictureSize.Small
                            Return smallImageData
                        Case PictureSize.Medium
                            Return largeImageData
                        Case Else
                            Return mainImageData
                    End Select
                Finally
                    If smallImagePending OrElse largeImagePending OrElse mainImagePending Then
                        SyncLock cachedThumbPictureUrls
                            If smallImagePending Then
                                pendingThumbPictures.Remove(smallUrl)
                            End If
                            If largeImagePending Then
                                pendingThumbPictures.Remove(largeUrl)
                            End If
                            If mainImagePending Then
                                pendingThumbPictures.Remove(targetPictureUrl)
                            End If
                        End SyncLock
                    End If
                End Try
            End Function

            ''' <summary>
            ''' Only for files with Opened status. With missingPicturesOnly, a copy is made only
            ''' when the requested size is not yet cached.
            ''' </summary>
            Public Shared Sub UpdatePicture(ByVal file As MediaFile, ByVal pictureSize As PictureSize, Optional ByVal missingPicturesOnly As Boolean = False)
                If file.Status <> MediaFileStatus.Opened Then Return
                Try
                    Dim sourceUrl As Url = GetSourcePictureUrl(file)
                    If Not sourceUrl.IsEmpty Then
                        Dim targetUrl As Url = GetTargetPictureUrl(sourceUrl)
                        If Not missingPicturesOnly Then
                            SavePicture(file, targetUrl, pictureSize)
                        Else
                            Dim verifyUrl As Url = targetUrl
                            Select Case pictureSize
                                Case PictureSize.Small
                                    verifyUrl.FilenameExtension = ".png"
                                Case PictureSize.Medium
                                    verifyUrl.FilenameExtension = ".jpg"
                            End Select
                            If Not PictureIsCached(verifyUrl) Then
                                SavePicture(file, targetUrl, pictureSize)
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' True only for the first caller to claim the url; ResetWaitFileSave releases it.
            ''' </summary>
            Private Shared Function SetWaitFileSave(ByVal url As Url) As Boolean
                SyncLock fileSaveLock
                    Return fileSaveLock.Add(url)
                End SyncLock
            End Function
            Private Shared Sub ResetWaitFileSave(ByVal url As Url)
                SyncLock fileSaveLock
                    fileSaveLock.Remove(url)
                End SyncLock
            End Sub

            ''' <summary>
            ''' Deletes the .dat and .jpg copies unless smallPictureOnly is set, and always deletes
            ''' the .png. The lambda reads targetUrl when it runs, so changing the extension between
            ''' calls retargets it.
            ''' </summary>
            Public Shared Sub DeletePicture(ByVal file As MediaFile, Optional ByVal smallPictureOnly As Boolean = False)
                Try
                    Dim sourceUrl As Url = GetSourcePictureUrl(file)
                    If Not sourceUrl.IsEmpty Then
                        Dim targetUrl As Url = GetTargetPictureUrl(sourceUrl)
                        Dim deleteCacheFiles As Windows.Forms.MethodInvoker = Sub()
                                                                                  MassStorage.DeleteFile(targetUrl)
                                                                                  SyncLock cachedThumbPictureUrls
                                                                                      LoadCachedPictureUrls()
                                                                                      cachedThumbPictureUrls.Remove(targetUrl)
                                                                                  End SyncLock
                                                                              End Sub
                        If Not smallPictureOnly Then
                            deleteCacheFiles()
                            targetUrl.FilenameExtension = ".jpg"
                            deleteCacheFiles()
                        End If
                        targetUrl.FilenameExtension = ".png"
                        deleteCacheFiles()
                    End If
                Catch ex As Exception
                End Try
            End Sub

            ''' <summary>
            ''' Only for embedded primary pictures, whose cache names depend on the track url. After
            ''' a track moves from fromUrl, each cached .dat, .png and .jpg is renamed to the new
            ''' name and the set is updated.
            ''' </summary>
            Public Shared Sub MoveEmbeddedPicture(ByVal file As MediaFile, ByVal fromUrl As Url)
                If GetSourcePictureLocation(file) <> PictureLocations.EmbedInFile Then Return
                Dim tempFileUrl As Url = GetTargetPictureUrl(fromUrl)
                Dim targetUrl As Url = GetTargetPictureUrl(file.Url)
                For Each fileExt As String In {".dat", ".png", ".jpg"}
                    Try
                        tempFileUrl.FilenameExtension = fileExt
                        If PictureIsCached(tempFileUrl) Then
                            targetUrl.FilenameExtension = fileExt
                            SyncLock cachedThumbPictureUrls
                                LoadCachedPictureUrls()
                                cachedThumbPictureUrls.Remove(tempFileUrl)
                                cachedThumbPictureUrls.Add(targetUrl)
                            End SyncLock
                            If Win32.NativeIO.File.Exists(targetUrl) Then
                                Win32.NativeIO.File.Delete(targetUrl, True)
                            End If
                            Win32.NativeIO.File.Move(tempFileUrl, targetUrl, True)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End Sub

            ''' <summary>
            ''' Decides whose picture a cache entry copies. With no artwork and folder.jpg scanning
            ''' on, it is the folder thumb of a rooted track. With artwork, it is the first
            ''' picture's linked file, else the folder thumb when that flag is set. In every other
            ''' case it is the track url, meaning the embedded picture.
            ''' </summary>
            Private Shared Function GetSourcePictureUrl(ByVal file As MediaFile) As Url
                If file.Artwork.Count = 0 Then
                    If AlbumArtworkManager.ScanFolderJpg AndAlso file.Url.IsUrlRooted Then
                        Return FileLocation.GetFolderThumbUrl(file)
                    End If
                Else
                    Dim pictureInfo As PictureInformation = file.Artwork(0)
                    If pictureInfo.LinkToFile AndAlso Not pictureInfo.LinkedFileUrl.IsEmpty Then
                        Return pictureInfo.LinkedFileUrl
                    ElseIf (pictureInfo.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
                        Return FileLocation.GetFolderThumbUrl(file)
                    End If
                End If
                Return file.Url
            End Function

            ''' <summary>
            ''' Mirrors GetSourcePictureUrl's choices and returns the matching location flag.
            ''' </summary>
            Private Shared Function GetSourcePictureLocation(ByVal file As MediaFile) As PictureLocations
                If file.Artwork.Count = 0 Then
                    If AlbumArtworkManager.ScanFolderJpg AndAlso file.Url.IsUrlRooted Then
                        Return PictureLocations.FolderThumb
                    End If
                Else
                    Dim pictureInfo As PictureInformation = file.Artwork(0)
                    If pictureInfo.LinkToFile AndAlso Not pictureInfo.LinkedFileUrl.IsEmpty Then
                        Return PictureLocations.LinkToSource
                    ElseIf (pictureInfo.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
                        Return PictureLocations.FolderThumb
                    End If
                End If
                Return PictureLocations.EmbedInFile
            End Function

            ''' <summary>
            ''' The bucket is |folderHash Mod 10|, giving subfolders 0 to 9. The name is
            ''' Hex(folderHash) &amp; "_" &amp; Hex(filename hash) &amp; ".dat". For a folder hash
            ''' of -23 the bucket is 3 and Hex gives FFFFFFE9. Text before the first "\" (or "/" for
            ''' web urls) is left out of the folder hash.
            ''' </summary>
            Private Shared Function GetTargetPictureUrl(ByVal sourceUrl As Url) As Url
                Dim folderFilter As String
                Dim folderHash As Integer
                If sourceUrl.Scheme = UrlScheme.Web Then
                    Dim index As Integer = sourceUrl.Location.LastIndexOf("/"c)
                    If index = -1 Then
                        folderFilter = sourceUrl.Location
                    Else
                        folderFilter = sourceUrl.Location.Substring(0, index)
                    End If
                    folderHash = StringComparer.OrdinalIgnoreCase.GetHashCode(folderFilter.Substring(folderFilter.IndexOf("/"c) + 1))
                Else
                    folderFilter = CStr(sourceUrl.FolderPath)
                    folderHash = StringComparer.OrdinalIgnoreCase.GetHashCode(folderFilter.Substring(folderFilter.IndexOf("\"c) + 1))
                End If
                Return FileLocation.BuildUrl(ResourceCacheManager.AlbumCoversCachePath, Math.Abs(folderHash Mod 10).ToString & "\" & Hex(folderHash) & "_" & Hex(StringComparer.OrdinalIgnoreCase.GetHashCode(sourceUrl.Filename)) & ".dat")
            End Function

            ''' <summary>
            ''' Gives the .dat path; GetPictureFileLink checks it before writing a temp copy.
            ''' </summary>
            Public Shared Function GetPrimaryPictureUrl(ByVal file As MediaFile) As Url
                Dim sourceUrl As Url = GetSourcePictureUrl(file)
                If Not sourceUrl.IsEmpty Then
                    Return GetTargetPictureUrl(sourceUrl)
                End If
                Return Url.Empty
            End Function
        End Class
End Class
End Namespace
