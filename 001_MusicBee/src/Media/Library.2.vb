' Builds lists of reorganisation actions for bringing media into the library and runs them through
' FileOrganisation.ExecuteReorganisation. GetAssessment scans folders, classifies each audio,
' video or playlist file and returns the actions so that ImportFiles can execute them later, while
' the two external-library imports build actions from another player's collection and execute them
' at once. Files already in the library get no action, a rescan or a counter update. New files are
' routed to the inbox, podcasts, video, audiobooks or music, depending on moveToInbox and
' KeepOrganised. Progress and per-file failures are reported through the AssessingFile,
' AssessmentFailed and ReadFile events.
Imports _WMP = WMPLib

Namespace Media
Partial Class Library

  Partial Public Class Import

#Region "Assessment"

    ''' <summary>
    ''' Works in two passes: the first collects candidate urls with their modification dates, and
    ''' the second turns each one into an action. scannedUrls receives every collected url,
    ''' including ones later skipped as excluded types. Unchanged library files still add an action
    ''' whose Action is None.
    ''' </summary>
    Public Shared Function GetAssessment(ByVal fromFolders As List(Of FolderLocation), ByVal importPlaylists As Boolean, ByVal importVideo As Boolean, ByVal moveToInbox As Boolean,
      ByVal excludeFileTypes() As String, ByVal scanFolderArtwork As Boolean, ByRef scannedUrls As Dictionary(Of Url, Date)) As List(Of ReorganisationAction)
      ' The dictionary ignores case, so a file found through two overlapping fromFolders is kept
      ' once, with the last date seen.
      Dim urls As New Dictionary(Of Url, Date)(UrlComparer.OrdinalIgnoreCase)
      For Each fromFolder As FolderLocation In fromFolders
        ' A folder that fails to enumerate is logged and skipped, and any urls already gathered
        ' from it stay in the dictionary.
        Try
          For Each fileInfo As DirectoryFileInfo In Win32.NativeIO.Directory.EnumerateFiles(fromFolder, Nothing, Win32.DirectorySearchOption.AllDirectories, True, True)
            Dim fileUrl As Url = fileInfo.Url
            If File.IsAudioFile(fileUrl) OrElse (importVideo AndAlso File.IsVideoFile(fileUrl)) Then
              ' Length is integer-divided to whole kilobytes, so 500,000 bytes gives 488, which is
              ' dropped when IgnoreSmallFileSize is 500. Files ending in .asx are never dropped by
              ' size.
              If Library.Settings.FolderMonitor.IgnoreSmallFiles AndAlso Not fileUrl.Location.EndsWith(".asx", StringComparison.OrdinalIgnoreCase) AndAlso (fileInfo.Length \ 1024) < Library.Settings.FolderMonitor.IgnoreSmallFileSize Then
                Continue For
              End If
              urls(fileUrl) = fileInfo.DateModified
            ElseIf importPlaylists AndAlso File.IsPlaylistFile(fileUrl) Then
              ' Playlists are kept only when importPlaylists is set, and videos only when
              ' importVideo is set. All other files are ignored.
              urls(fileUrl) = fileInfo.DateModified
            End If
          Next
        Catch ex As Exception
          ErrorHandler.LogMessage(String.Format("Unable to scan folder '{0}'{1}", fromFolder, Environment.NewLine & ex.Message))
        End Try
      Next

      ' An empty list is turned into Nothing so the later test is a single null check. Sorting is
      ' required because Array.BinarySearch needs an array sorted with the same comparer, and it
      ' reorders the caller's array in place.
      If excludeFileTypes Is Nothing OrElse excludeFileTypes.Length = 0 Then
        excludeFileTypes = Nothing
      Else
        Array.Sort(excludeFileTypes, StringComparer.OrdinalIgnoreCase)
      End If

      Dim actions As New List(Of ReorganisationAction)
      Dim newFiles As New List(Of MediaFile)
      Dim filesCount As Integer = 0
      Dim affectedFolders As New HashSet(Of FolderLocation)(FolderLocationComparer.OrdinalIgnoreCase)
      Dim podcastFolders As New List(Of FolderLocation)
      ' Podcast folders are the subscriptions root plus every SaveToFolder outside it. Folders
      ' inside the root are already matched by the root's IsParentOf test. Nothing is added when
      ' there are no subscriptions.
      Dim subscriptions As List(Of Subscription) = SubscriptionManager.GetSubscriptions
      If subscriptions.Count > 0 Then
        podcastFolders.Add(Library.Settings.Subscriptions.RootFolderPath)
        For Each subscription As Subscription In subscriptions
          If Not subscription.SaveToFolder.IsEmpty AndAlso Not subscription.SaveToFolder.IsChildOf(Library.Settings.Subscriptions.RootFolderPath) Then
            podcastFolders.Add(subscription.SaveToFolder)
          End If
        Next
      End If

      Dim scannedFiles As New List(Of MediaFile)
      For Each kvp As KeyValuePair(Of Url, Date) In urls
        Dim fileUrl As Url = kvp.Key
        Dim dateModified As Date = kvp.Value
        Try
          Dim audio As Boolean = File.IsAudioFile(fileUrl)
          Dim video As Boolean = (importVideo AndAlso File.IsVideoFile(fileUrl))
          ' The exclusion test runs before the library check, so an excluded extension gets no
          ' action even for a file already in the library.
          If excludeFileTypes IsNot Nothing AndAlso Array.BinarySearch(excludeFileTypes, fileUrl.FilenameExtension, StringComparer.OrdinalIgnoreCase) >= 0 Then
            Continue For
          ElseIf audio OrElse video Then
            ' Progress passes actions built so far, the total url count (playlists and excluded
            ' files included) and the number of new media files counted.
            RaiseEvent AssessingFile(fileUrl, actions.Count, urls.Count, filesCount)
            Dim assessedFile As MediaFile = FileManager.GetFile(fileUrl)
            Dim action As ReorganisationAction
            ' For a library file, an unchanged date gives None. Otherwise the tags are rescanned,
            ' rescan failures are ignored, and the action is Rescan either way.
            If IsInLibrary(fileUrl) Then
              'presume same file
              action = New ReorganisationAction(assessedFile)
              If assessedFile.DateModified = dateModified Then
                action.Action = ReorganisationActions.None
              Else
                Try
                  FileManager.RescanFile(assessedFile)
                  FileManager.SetCacheDirty(False)
                Catch
                End Try
                action.Action = ReorganisationActions.Rescan
              End If
            Else
              ' Files that FileManager reports as playlists get no action on the media path.
              If assessedFile.IsPlaylistFile Then
                Continue For
              End If
              ' A podcast flag in the tags, or a location under any podcast folder, sends the file
              ' to podcasts. filesCount is raised here for flagged files and at the end of this
              ' branch for all others.
              If assessedFile.TagHasValue(TagCode.PodcastFlag) Then
                action = New ReorganisationAction(assessedFile)
                action.Action = ReorganisationActions.MoveToPodcasts
                filesCount += 1
              Else
                action = Nothing 'not a podcast
                For i = 0 To podcastFolders.Count - 1
                  If podcastFolders(i).IsParentOf(assessedFile.Url) Then
                    action = New ReorganisationAction(assessedFile)
                    action.Action = ReorganisationActions.MoveToPodcasts
                    Exit For
                  End If
                Next
                If action Is Nothing Then
                  Dim category As MediaCategory
                  ' A file counts as video only when it is not also audio. Only files classed as
                  ' music are recorded for the cue sheet refresh after the loop.
                  If video AndAlso Not audio Then
                    category = MediaCategory.Video
                  Else
                    If File.IsAudioBookFile(assessedFile) Then
                      category = MediaCategory.AudioBook
                    Else
                      affectedFolders.Add(fileUrl.FolderPath)
                      newFiles.Add(assessedFile)
                      category = MediaCategory.Music
                    End If
                  End If
                  If moveToInbox Then
                    action = New ReorganisationAction(assessedFile)
                    action.Action = ReorganisationActions.MoveToInbox
                  Else
                    If KeepOrganised Then
                      ' With KeepOrganised set, the organisation rules decide the action and
                      ' issues. A missing tag also marks the file NotReorganised unless
                      ' AllowReorganiseTagsMissing is set.
                      action = Organisation.GetReorganisationAssessment(assessedFile, category)
                      If Not Library.Settings.AllowReorganiseTagsMissing AndAlso (action.Issues And ReorganisationIssues.MissingTag) = ReorganisationIssues.MissingTag Then
                        action.Issues = action.Issues Or ReorganisationIssues.NotReorganised
                      End If

                      ' No action and no issues means the file needs no move, so the action is
                      ' taken from the first category, video then audiobook, whose organised
                      ' folder IsTargetInOrganisedFolder matches for the current url. Music is
                      ' used otherwise.
                      If action.Action = ReorganisationActions.None AndAlso action.Issues = ReorganisationIssues.None Then
                        If IsTargetInOrganisedFolder(assessedFile, assessedFile.Url, MediaCategory.Video) Then
                          action.Action = ReorganisationActions.MoveToVideo
                        ElseIf IsTargetInOrganisedFolder(assessedFile, assessedFile.Url, MediaCategory.AudioBook) Then
                          action.Action = ReorganisationActions.MoveToAudiobooks
                        Else
                          action.Action = ReorganisationActions.MoveToMusic
                        End If
                      End If
                    Else
                      action = New ReorganisationAction(assessedFile)
                      Select Case category
                        Case MediaCategory.AudioBook : action.Action = ReorganisationActions.MoveToAudiobooks
                        Case MediaCategory.Video : action.Action = ReorganisationActions.MoveToVideo
                        Case Else : action.Action = ReorganisationActions.MoveToMusic
                      End Select
                    End If
                  End If
                End If
                filesCount += 1
              End If
            End If
            ' Any action other than None drops the file's in-memory lyrics and, when
            ' scanFolderArtwork is set, queues the file for folder artwork lookup. The action is
            ' added to the list whatever its kind.
            If action.Action <> ReorganisationActions.None Then
              assessedFile.RemoveLyrics()
              If scanFolderArtwork Then scannedFiles.Add(assessedFile)
            End If
            actions.Add(action)
          ElseIf importPlaylists Then
            Dim playlistName As String = fileUrl.FilenameWithoutExtension
            Dim exists As Boolean = False
            For Each playlist As PlaylistInfo In Library.Playlists.GetPlaylists
              If String.Compare(playlist.Name, playlistName, StringComparison.OrdinalIgnoreCase) = 0 Then
                exists = True
                Exit For
              End If
            Next
            If Not exists Then
              Dim action As New ReorganisationAction()
              action.SourceUrl = fileUrl
              action.Action = ReorganisationActions.AddPlaylist
              actions.Add(action)
            End If
          End If
        Catch threadabort As Threading.ThreadAbortException
        Catch ex As Exception
          ' A handler that throws is ignored, so one bad file cannot end the scan.
          Try
            RaiseEvent AssessmentFailed(fileUrl, ex)
          Catch
          End Try
        End Try
      Next
      scannedUrls = urls
      ' Artwork linking and cue sheet refresh run once, after every file has been assessed.
      AlbumArtworkManager.FindAndLinkArtwork(scannedFiles.ToArray(), False, Nothing)
      FileManager.RefreshExternalCueSheets(affectedFolders, newFiles)
      Return actions
    End Function

    Public Shared Sub ImportFiles(ByVal actions As List(Of ReorganisationAction))
      ' Runs the actions returned by GetAssessment.
      FileOrganisation.ExecuteReorganisation(actions, False, False)
    End Sub

#End Region

#Region "iTunes"

    ''' <summary>
    ''' Runs in three phases: it writes the artwork images to disk, builds actions for the tracks,
    ''' and saves the playlists. All actions are then executed together in one call.
    ''' </summary>
    Public Shared Sub ImportItunesMediaLibrary(ByVal itunesUrl As Url, ByVal importVideo As Boolean, ByVal updateExistingCounters As Boolean, ByVal moveToInbox As Boolean)

      Dim actions As New List(Of ReorganisationAction)
      ' Maps each artwork file name, without extension, to the image url written for it. The first
      ' entry for a name wins.
      Dim artworks As New Dictionary(Of String, Url)(StringComparer.Ordinal)

      Dim artworkFolder As FolderLocation = FolderLocation.BuildPath(Library.RootFolderPath, "Artwork", "iTunes")
      Dim artworkFolderExists As Boolean = StorageManager.FolderExists(artworkFolder)

      For Each fileUrl As Url In GetItcArtworkUrls(itunesUrl)
        Try

          Dim artwork As ItcImageFile = GetItcArtworkFile(fileUrl)
          Dim name As String = fileUrl.FilenameWithoutExtension
          Dim displayName As String = name
          ' Only the text after the first dash names the image, so "A-B" is written as "B" plus
          ' the picture's extension. Different names with the same suffix therefore share one
          ' image file.
          Dim dashIndex As Integer = displayName.IndexOf("-"c)
          If dashIndex <> -1 Then displayName = displayName.Substring(dashIndex + 1)
          Dim artworkFile As Url = FileLocation.BuildUrl(artworkFolder, displayName + artwork.Picture.GetDefaultFileExtension())
          ' The artwork folder is created on first use, so no folder is made when there is no
          ' artwork.
          If Not artworkFolderExists Then
            StorageManager.CreateFolder(artworkFolder)
            artworkFolderExists = True
          End If
          ' An image file that already exists is never overwritten, and nothing is written when
          ' the picture has no data. The name is still mapped to that url below.
          If Not StorageManager.FileExists(artworkFile) AndAlso artwork.Picture.Data.HasValue Then
            Using f As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(artworkFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, False)
              f.Write(artwork.Picture.Data.Value, 0, artwork.Picture.Data.Length)
            End Using
          End If

          If Not artworks.ContainsKey(name) Then
            artworks.Add(name, artworkFile)
          End If

        Catch ex As Exception
          ErrorHandler.LogError(ex)
        End Try
      Next

      Dim files As List(Of MediaFile)
      Dim itunesPlaylists As List(Of PlaylistInfo)

      ' Fills files and itunesPlaylists through ByRef arguments.
      GetItunesMediaLibrary(itunesUrl, files, itunesPlaylists)

      For Each itunesFile As MediaFile In files
        ' For opened library files, play count, skip count and rating are overwritten even when
        ' lower. Last played only moves forward, so an older imported date is ignored.
        If IsInLibrary(itunesFile.Url) Then
          If updateExistingCounters Then
            Dim existingFile As MediaFile = FileManager.GetFile(itunesFile.Url)
            If existingFile.Status = MediaFileStatus.Opened Then
              existingFile.PlayCount = itunesFile.PlayCount
              If itunesFile.DateLastPlayed > existingFile.DateLastPlayed Then existingFile.DateLastPlayed = itunesFile.DateLastPlayed
              existingFile.SkipCount = itunesFile.SkipCount
              existingFile.Rating = itunesFile.Rating
              Dim action As New ReorganisationAction(existingFile)
              action.Action = ReorganisationActions.UpdateRatingOnly
              actions.Add(action)
            End If
          End If
        Else
          ' The FileTempId tag is the key matched against artwork names. A match links the image
          ' to the file as its primary cover instead of embedding it.
          Dim artworkKey As String = itunesFile(TagCode.FileTempId)
          Dim artworkUrl As Url
          If artworkKey.Length > 0 AndAlso artworks.TryGetValue(artworkKey, artworkUrl) Then
            Dim artwork As New PictureInformation(PictureCategory.AlbumCover)
            artwork.LinkedFileUrl = artworkUrl
            artwork.Locations = artwork.Locations Or PictureLocations.LinkToSource
            itunesFile.Artwork.SetPrimaryPicture(artwork)
          End If
          Dim action As New ReorganisationAction(itunesFile)
          Dim audio As Boolean = File.IsAudioFile(itunesFile.Url)
          Dim video As Boolean = File.IsVideoFile(itunesFile.Url)
          ' Here video means any video file, even one that is also audio. Unwanted videos still
          ' add a None action.
          If video AndAlso Not importVideo Then
            action.Action = ReorganisationActions.None
          ElseIf moveToInbox Then
            action.Action = ReorganisationActions.MoveToInbox
          Else
            ' Without KeepOrganised, video-only is tested before audiobook. With it, audiobook is
            ' tested first and TargetUrl comes from the first organisation template of the chosen
            ' category.
            If Not KeepOrganised Then
              If video AndAlso Not audio Then
                action.Action = ReorganisationActions.MoveToVideo
              ElseIf File.IsAudioBookFile(itunesFile) Then
                action.Action = ReorganisationActions.MoveToAudiobooks
              Else
                action.Action = ReorganisationActions.MoveToMusic
              End If
            Else
              If File.IsAudioBookFile(itunesFile) Then
                action.Action = ReorganisationActions.MoveToAudiobooks
                action.TargetUrl = Library.Organisation.AudioBookOrganisation(0).GetFormatedUrl(itunesFile, True)
              ElseIf video AndAlso Not audio Then
                action.Action = ReorganisationActions.MoveToVideo
                action.TargetUrl = Library.Organisation.VideoOrganisation(0).GetFormatedUrl(itunesFile, True)
              Else
                action.Action = ReorganisationActions.MoveToMusic
                action.TargetUrl = Library.Organisation.MusicOrganisation(0).GetFormatedUrl(itunesFile, True)
              End If
            End If
          End If
          actions.Add(action)
        End If
      Next

      Dim playlistFileExtension As String = Library.Playlists.LibraryFilenameExtension
      For Each iTunesPl As StaticPlaylist In itunesPlaylists
        Try
          ' Each playlist is placed in the library playlists folder under its own name and the
          ' library extension, and is skipped when one already exists there. Member files are
          ' cached first, web urls in WebHistory, before the playlist is saved and queued.
          iTunesPl.ContentLocation.Url = FileLocation.BuildUrl(Library.Playlists.RootFolderPath, iTunesPl.Name + playlistFileExtension)
          If Not Library.Playlists.PlaylistExists(iTunesPl.Url) Then
            Dim iTunesPlFiles As List(Of MediaFile) = iTunesPl.GetFiles(SortOrder.None)
            For Each fileStatus As MediaFile In iTunesPlFiles
              If fileStatus.Url.Scheme = UrlScheme.Web Then
                If Not FileManager.WebHistory.IsCached(fileStatus.Url) Then FileManager.WebHistory.UpdateCache(fileStatus)
              Else
                If Not FileManager.IsCached(fileStatus.Url) Then FileManager.UpdateCache(fileStatus)
              End If
            Next
            iTunesPl.Save()
            Dim action As New ReorganisationAction()
            action.Action = ReorganisationActions.AddPlaylist
            action.SourceUrl = iTunesPl.Url
            actions.Add(action)
          End If
        Catch ex As Exception
          ErrorHandler.LogError(ex)
        End Try
      Next

      FileOrganisation.ExecuteReorganisation(actions, False, False)

    End Sub

#End Region

#Region "Windows Media Player"

    ''' <summary>
    ''' Adds the files of Windows Media Player's library (and its playlists) that the library
    ''' lacks, and brings the counters of those it has up to date when asked.
    ''' </summary>
    Public Shared Sub ImportWindowsMediaLibrary(ByVal importVideo As Boolean, ByVal updateExistingCounters As Boolean, ByVal moveToInbox As Boolean)
      ' The lists are filled by GetWindowsMediaLibrary and then turned into actions that run in
      ' one call.
      Dim files As List(Of MediaFile) = Nothing
      Dim playlists As List(Of PlaylistInfo) = Nothing
      GetWindowsMediaLibrary(files, playlists)
      Dim actions As New List(Of ReorganisationAction)
      For Each wmpFile As MediaFile In files
        If IsInLibrary(wmpFile.Url) Then
          ' Only play count and rating are updated, since those are the only counters read from
          ' the player, and only for opened files.
          If Not updateExistingCounters Then Continue For
          Dim existingFile As MediaFile = FileManager.GetFile(wmpFile.Url)
          If existingFile.Status <> MediaFileStatus.Opened Then Continue For
          existingFile.PlayCount = wmpFile.PlayCount
          existingFile.Rating = wmpFile.Rating
          actions.Add(New ReorganisationAction(existingFile) With {.Action = ReorganisationActions.UpdateRatingOnly})
          Continue For
        End If
        ' Unlike the import above, video here excludes files that are also audio, so such files go
        ' to audiobooks or music.
        Dim video As Boolean = File.IsVideoFile(wmpFile.Url) AndAlso Not File.IsAudioFile(wmpFile.Url)
        Dim action As New ReorganisationAction(wmpFile)
        If video AndAlso Not importVideo Then
          action.Action = ReorganisationActions.None
        ElseIf moveToInbox Then
          action.Action = ReorganisationActions.MoveToInbox
        ElseIf video Then
          action.Action = ReorganisationActions.MoveToVideo
        ElseIf File.IsAudioBookFile(wmpFile) Then
          action.Action = ReorganisationActions.MoveToAudiobooks
        Else
          action.Action = ReorganisationActions.MoveToMusic
        End If
        actions.Add(action)
      Next
      For Each playlist As PlaylistInfo In playlists
        ' Every playlist found is queued with no check for an existing playlist of the same name.
        actions.Add(New ReorganisationAction() With {.Action = ReorganisationActions.AddPlaylist, .SourceUrl = playlist.Url})
      Next
      FileOrganisation.ExecuteReorganisation(actions, False, False)
    End Sub

    ''' <summary>
    ''' Reads every item of the player's media collection through its automation object and keeps
    ''' only files that exist on disk and are supported. Tags are built from the item's attributes,
    ''' then artwork is linked and playlists are gathered.
    ''' </summary>
    Private Shared Sub GetWindowsMediaLibrary(ByRef files As List(Of MediaFile), ByRef playlists As List(Of PlaylistInfo))
      files = New List(Of MediaFile)
      playlists = New List(Of PlaylistInfo)

      Dim wmp As New _WMP.WindowsMediaPlayer()
      Dim allMedia As _WMP.IWMPPlaylist = wmp.mediaCollection.getAll()

      For i As Integer = 0 To allMedia.count - 1
        Try
          Dim media As _WMP.IWMPMedia = allMedia(i)
          Dim mediaUrl As New Url(media.sourceURL)
          If StorageManager.FileExists(mediaUrl) AndAlso File.IsSupportedMediaFile(mediaUrl) Then
            ' i and the collection count give the progress, which includes items that were
            ' skipped.
            RaiseEvent ReadFile(mediaUrl, i, allMedia.count)

            Dim wmpFile As New MediaFile(mediaUrl)
            ' Whether lyrics exist is recorded before the lyrics themselves are dropped from
            ' memory.
            wmpFile.SetHasLyrics(LyricsManager.GetUnsynchronisedLyrics(wmpFile, Nothing) IsNot Nothing, LyricsManager.GetSynchronisedLyrics(wmpFile, Nothing) IsNot Nothing)
            wmpFile.RemoveLyrics()
            wmpFile(TagCode.Title) = media.getItemInfo("Title")
            wmpFile(TagCode.Artist) = media.getItemInfo("Artist")
            wmpFile(TagCode.AlbumArtistTagged) = media.getItemInfo("WM/AlbumArtist")
            wmpFile(TagCode.Album) = media.getItemInfo("WM/AlbumTitle")
            wmpFile(TagCode.Conductor) = media.getItemInfo("WM/Conductor")
            wmpFile(TagCode.Composer) = media.getItemInfo("WM/Composer")
            wmpFile(TagCode.Genre) = media.getItemInfo("WM/Genre")
            wmpFile(TagCode.Comment) = media.getItemInfo("Description")
            wmpFile(TagCode.Mood) = media.getItemInfo("WM/Mood")
            wmpFile(TagCode.Publisher) = media.getItemInfo("WM/Publisher")
            wmpFile(TagCode.TrackNo) = media.getItemInfo("WM/TrackNumber")
            wmpFile(TagCode.Lyricist) = media.getItemInfo("WM/Writer")

            Dim dt As Date
            ' A parseable release date wins and is written in the configured date format.
            ' Otherwise WM/Year is used unless it is empty or "0".
            If Date.TryParse(media.getItemInfo("ReleaseDate"), dt) Then
              wmpFile(TagCode.Year) = dt.ToString(Global.MusicBee.Settings.EnvironmentSettings.DateFormat)
            Else
              Dim s As String = media.getItemInfo("WM/Year")
              If s.Length > 0 AndAlso s <> "0" Then wmpFile(TagCode.Year) = s
            End If

            ' When AcquisitionTime parses, the date added is kept and may not be reset.
            If Date.TryParse(media.getItemInfo("AcquisitionTime"), wmpFile.DateAdded) Then
              wmpFile.DateAddedResetAllowed = False
            End If
            Dim rating As Integer
            ' The shared rating is tried before the user rating. The 0 to 99 scale maps to steps
            ' of 20, so 50 gives 60 and 0 gives -1 (unrated). Values outside 0 to 99 leave the
            ' rating unchanged.
            If Integer.TryParse(media.getItemInfo("WM/SharedUserRating"), rating) OrElse Integer.TryParse(media.getItemInfo("UserRating"), rating) Then
              Select Case (rating)
                Case 0 : wmpFile.Rating = -1
                Case 1 To 12 : wmpFile.Rating = 20
                Case 13 To 37 : wmpFile.Rating = 40
                Case 38 To 62 : wmpFile.Rating = 60
                Case 63 To 86 : wmpFile.Rating = 80
                Case 87 To 99 : wmpFile.Rating = 100
              End Select
            End If

            ' A missing, invalid or over-65535 count makes TryParse return 0 as the play count.
            UInt16.TryParse(media.getItemInfo("UserPlayCount"), wmpFile.PlayCount)
            files.Add(wmpFile)
          End If
        Catch ex As Exception
          ErrorHandler.LogError(ex)
        End Try
      Next

      ' Artwork is linked for all gathered files in one call.
      AlbumArtworkManager.FindAndLinkArtwork(files.ToArray(), False, Nothing)

      ' Only top-level .wpl files in the Playlists and My Playlists folders under the user's music
      ' folder are read.
      For Each folderPath As FolderLocation In { _
          FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic), "Playlists"), _
          FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic), "My Playlists") _
        }
        For Each plFileUrl As Url In Win32.NativeIO.Directory.EnumerateUrls(folderPath, "*.wpl", Win32.DirectorySearchOption.TopDirectoryOnly, False)
          Try
            Dim pl As New PlaylistInfo(plFileUrl)
            For Each fileStatus As MediaFile In pl.GetFiles(SortOrder.None)
              ' Uncached local member files are cached. Web urls are skipped, and a playlist that
              ' fails to load is silently left out.
              If Not FileManager.IsCached(fileStatus.Url) AndAlso fileStatus.Url.Scheme <> UrlScheme.Web Then FileManager.UpdateCache(FileManager.GetFile(fileStatus.Url))
            Next
            playlists.Add(pl)
          Catch
          End Try
        Next
      Next
      ' A final ReadFile with an empty url and index equal to the count marks the end of the read.
      RaiseEvent ReadFile(Url.Empty, allMedia.count, allMedia.count)

    End Sub

#End Region

  End Class

End Class
End Namespace
