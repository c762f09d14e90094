' Exposes host-side services to plugins through private members of a partial class: artwork and
' control placement, numeric command dispatch, tag reads and writes, colours, settings lookups and
' per-file ids. Integer codes coming from the caller are range-checked or mapped to application
' enums, and anything that touches the UI is run through Program.InvokeOnUi. String results have
' Handle variants that copy them into unmanaged memory with Marshal.StringToHGlobalUni. Tag reads
' resolve a URL to a MediaFile through LoadTrack, or through the cue cache when the URL ends in
' "#", and then go through FormatTagValue. Tag writes in SetTagValue edit clones held in
' _cachedItems or _pendingByTrack under _syncLock.
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Friend NotInheritable Class PluginHost2

    ''' <summary>
    ''' Holds the handle returned by StatusReporter.LoadImage; BeginArtworkLoad is the only member
    ''' here that assigns it.
    ''' </summary>
    Private _tagReader As CheckTree.NodeHandle
    ''' <summary>
    ''' The done and error handlers from the latest BeginArtworkLoad call, kept in the field as a
    ''' two-element array in that order.
    ''' </summary>
    Private _handlers As EventHandler()

    ''' <summary>
    ''' Next persistent id to hand out, shared across instances and read and written only under
    ''' _staticLock in GetFilePersistentId; the library scan runs only while it equals -1.
    ''' </summary>
    Private Shared _activeSlot As Integer

#Region "Theme"
    ''' <summary>
    ''' Blocks until Program.ShutdownEvent is signalled, waits a further 500 ms, then normalises the
    ''' bitmap and passes it to StatusReporter.LoadImage. It always returns True; failures can only
    ''' surface through the passed handlers or as exceptions.
    ''' </summary>
    Private Function BeginArtworkLoad(ByVal mode As String, ByVal path As String, ByVal image As Bitmap, ByVal doneHandler As EventHandler, ByVal errorHandler As EventHandler) As Boolean
        Program.ShutdownEvent.WaitOne()
        Thread.Sleep(500)

        _handlers = {doneHandler, errorHandler}
        ' A bitmap that is already exactly BaseUnit square only has its DPI stamped; any other
        ' size is replaced by a rescaled copy from ImageLoader.ScaleImage.
        If image.Size = New Size(DisplayScale.BaseUnit, DisplayScale.BaseUnit) Then
            image.SetResolution(DisplayScale.Dpi, DisplayScale.Dpi)
        Else
            image = ImageLoader.ScaleImage(image, Nothing)
        End If
        _tagReader = StatusReporter.LoadImage(path, image, doneHandler, errorHandler)
        Return True
    End Function

    ''' <summary>
    ''' Registers handler as a menu click handler with PluginManager, using mode as the key.
    ''' </summary>
    Private Sub SubscribeEvent(ByVal mode As String, ByVal handler As EventHandler)
        PluginManager.AddMenuClickHandler(mode, handler)
    End Sub

    ''' <summary>
    ''' Only the Artwork area resolves; every other area returns Nothing, which for a Rectangle is
    ''' the all-zero default.
    ''' </summary>
    Private Function GetDisplayArea(ByVal area As DisplayArea) As Rectangle
        Select Case area
            Case DisplayArea.Artwork
                Return StatusReporter.GetArtworkBounds()
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Resizes only ScrollHost controls, with the assignment marshalled to the UI thread; any other
    ''' control is left untouched and False is returned.
    ''' </summary>
    Private Function TryResizeControl(ByVal control As Control, ByVal newSize As Size, ByVal isBitmap As Boolean) As Boolean
        Dim host = TryCast(control, ScrollHost)
        If host IsNot Nothing Then
            Program.InvokeOnUi(Sub() host.Size = newSize)
            Return True
        Else
            Return False
        End If
    End Function

    Private Function InvokeOnControl(ByVal control As Control, ByVal area As DisplayArea) As Control
        ' Placement happens only when the main window is the active form or the area is Status or
        ' Links; otherwise the control is returned without being placed.
        If Program.GetActiveForm() Is Program.MainWindow OrElse area = DisplayArea.Status OrElse area = DisplayArea.Links Then
            Dim place As MethodInvoker = Sub() StatusReporter.PlaceControl(control, area)
            Program.InvokeOnUi(Sub() place.Invoke())
        End If
        Return control
    End Function

    ''' <summary>
    ''' Has the EventHandler signature so it can be attached to events directly; sender and e are
    ''' ignored.
    ''' </summary>
    Private Sub RefreshUi(ByVal sender As Object, ByVal e As EventArgs)
        Program.StopTheatreMode()
    End Sub

    Private Sub RefreshControl(ByVal control As Control)
        ' Asks StatusReporter to redraw the panel for this control on the UI thread, passing no
        ' extra data and DisplayArea.None.
        Program.InvokeOnUi(Sub() StatusReporter.RefreshPanel(control, Nothing, Nothing, "", DisplayArea.None))
    End Sub
#End Region

#Region "Functions (Populated by Filtered MB Methods)"
    ''' <summary>
    ''' Returns an unmanaged UTF-16 copy that the receiver must free; when GetTagName returns
    ''' Nothing, Marshal.StringToHGlobalUni yields IntPtr.Zero.
    ''' </summary>
    Private Function GetTagNameHandle(ByVal tagId As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(GetTagName(tagId))
    End Function

    Private Function GetTagName(ByVal tagId As Integer) As String
        ' Accepts 0 through 218 inclusive. Note that GetTagDataType and SetFilter's first tag
        ' treat 0 as out of range.
        If tagId < 0 OrElse tagId > 218 Then Return Nothing

        Return TagCache.GetTagName(CType(tagId, MusicBee.Media.TagCode))
    End Function

    Private Function GetAppDataHandle() As IntPtr
        Return Marshal.StringToHGlobalUni(CStr(AppEnvironment.AppDataFolder))
    End Function

    Private Function GetAppDataPath() As String
        Return CStr(AppEnvironment.AppDataFolder)
    End Function

    ''' <summary>
    ''' Looks name up through Localiser.GetText, supplying fallback as the default text.
    ''' </summary>
    Private Function GetCodecName(ByVal name As String, ByVal fallback As String) As String
        Return Localiser.GetText(name, fallback)
    End Function

    Private Function ShowJumpList() As Boolean
        ' Always reports success; the command router's outcome is not checked.
        Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.ViewJumpList, Nothing, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' Maps caller command codes 1 to 12 to application actions. Any exception, including a failed
    ''' DirectCast of parameter, is logged and turns into False. Codes outside 1 to 12 do nothing
    ''' and still return True.
    ''' </summary>
    Private Function ExecuteCommand(ByVal command As Integer, ByVal parameter As Object) As Boolean
        Try
            Select Case command
                Case 1
                    ' Code 1 needs parameter to be a String path.
                    Browser.Open(CType(DirectCast(parameter, String), FilePath2), True)
                Case 2
                    Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.DeviceSynchronise, DirectCast(parameter, String), Nothing)
                Case 3
                    ' Code 3 goes through the single-argument ExecuteCommand overload with an
                    ' application command.
                    ExecuteCommand(MusicBee.ApplicationCommand.GeneralReload)
                Case 4
                    Program.InvokeOnUi(Sub() StatusReporter.UpdateWidget(Nothing, MusicBee.Media.TagCode.None, False))
                Case 5
                    Dim isExpanded As Boolean = False
                    ' isExpanded is captured by the lambda; reading it on the next line relies on
                    ' InvokeOnUi having run the lambda before it returns.
                    Program.InvokeOnUi(Sub() isExpanded = StatusReporter.IsExpanded())
                    Return isExpanded
                Case 6
                    Dim file = New FilePath2(DirectCast(parameter, String))
                    ' Code 6 handles files by extension: ".dat" is deleted, ".tmp" is banned as a
                    ' picture and then deleted, and anything else is only banned, and only when it
                    ' lives on a portable device.
                    Select Case file.GetExtension()
                        Case ".dat"
                            FileServices.FileServices.FileService.Delete(file, True)
                        Case ".tmp"
                            ArtistData.ArtworkLocator.BanPicture(file)
                            FileServices.FileServices.FileService.Delete(file, True)
                        Case Else
                            If file.GetPathKind() = FileKind2.PortableDevice Then ArtistData.ArtworkLocator.BanPicture(file)
                    End Select
                Case 7
                    ' Codes 7 to 10 act only when no global hotkey is registered for the matching
                    ' media key; otherwise they do nothing but still return True.
                    If Not KeyBindings.HasGlobalHotkey(Keys.MediaPlayPause) Then RefreshLibrary()
                Case 8
                    If Not KeyBindings.HasGlobalHotkey(Keys.MediaStop) Then TryClearPlaylist()
                Case 9
                    If Not KeyBindings.HasGlobalHotkey(Keys.MediaPreviousTrack) Then TryPlayNextTrack()
                Case 10
                    If Not KeyBindings.HasGlobalHotkey(Keys.MediaNextTrack) Then TryPlayPreviousTrack()
                Case 11 To 12
                    ' Codes 11 and 12 both open the picture viewer on the Bitmap in parameter; the
                    ' final flag is True only for 11.
                    PictureViewerHost.ShowViewer(Program.GetActiveForm(), FileServices.ImageCodec.FromBitmap(DirectCast(parameter, Bitmap)), " ", Nothing, command = 11)
            End Select
            Return True
        Catch ex As Exception
            ErrorLog.WriteExceptionToLog(ex)
        End Try
        Return False
    End Function

    Private Function SetFilter(ByVal tag As Integer, ByVal comparison As Integer, ByVal value As String, ByVal tag2 As Integer, ByVal comparison2 As Integer, ByVal value2 As String) As Boolean
        ' The first tag must be 1 to 218. tag2 may be 0, meaning there is no second rule.
        If tag <= 0 OrElse tag > 218 OrElse tag2 < 0 OrElse tag2 > 218 Then Return False

        Dim criteria As PlaylistCriteria
        ' Comparison 20 ignores tag and builds a single IsIn rule on tag code 32, listing artists
        ' similar to value above the configured minimum similarity rating; tag2, comparison2 and
        ' value2 are not used on this path.
        If comparison = 20 Then
            criteria = New PlaylistCriteria(New TagCondition(CType(32, MusicBee.Media.TagCode), MusicBee.Media.QueryComparisonType.IsIn, New List(Of String)(ArtistData.SimilarArtists.GetSimilarArtists(value, AppSettings.AutoDjSettings.MinimumArtistSimilarityRating))))
        Else
            criteria = New PlaylistCriteria(New TagCondition(CType(tag, MusicBee.Media.TagCode), CType(comparison, MusicBee.Media.QueryComparisonType), value))
            ' The second rule is added only when tag2 is non-zero, so comparison2 and value2 are
            ' ignored when tag2 is 0.
            If tag2 <> 0 Then criteria.AddRule(New TagCondition(CType(tag2, MusicBee.Media.TagCode), CType(comparison2, MusicBee.Media.QueryComparisonType), value2))
        End If
        ' The criteria are handed over wrapped in a one-element object array.
        Program.CommandRouter.ExecuteCommand(MusicBee.ApplicationCommand.GeneralSetFilter, New Object() {criteria}, Nothing)
        Return True
    End Function

    Private Function IsUnsupported(ByVal feature As Integer, ByVal option2 As Integer) As Boolean
        ' Returns False for every feature and option.
        Return False
    End Function

    Private Function GetPersistentIdHandle() As IntPtr
        Return Marshal.StringToHGlobalUni(GetPersistentId())
    End Function

    Private Function GetPersistentId() As String
        ' The current skin folder serves as the returned id.
        Return CStr(Settings.SkinSettings.GetCurrentSkinFolder())
    End Function

    ''' <summary>
    ''' Picks a colour scheme by element code, then a colour from it by role: Text gives
    ''' BorderColor, Background gives BackColor, Foreground gives AccentColor, and any other role
    ''' gives 0. Element 2 with default colours returns -1, and element 20 returns an
    ''' artwork-derived colour directly without going through the role mapping.
    ''' </summary>
    Private Function GetTagColor(ByVal element As Integer, ByVal renderer As ArtworkRenderer, ByVal role As ColorRole) As Integer
        Dim scheme As ColorScheme
        Select Case element
            Case -1, 0
                scheme = BarImageRenderer.SkinColors.MainView.Panel(renderer)
            Case 2
                If BarImageRenderer.DisplayConfig.DefaultColors Then Return -1
                scheme = BarImageRenderer.SkinColors.Elements.Heading(renderer)
            Case 7
                scheme = BarImageRenderer.SkinColors.Elements.Tab(renderer)
            Case 8
                ' For element 8, Background takes the pressed button scheme as is; every other
                ' role uses the normal button scheme blended against the player's back colour.
                Select Case role
                    Case ColorRole.Background
                        scheme = BarImageRenderer.SkinColors.Elements.Button.Pressed
                    Case Else
                        scheme = BarImageRenderer.SkinColors.Elements.Button.Normal(renderer)
                        scheme.BlendTranslucent(BarImageRenderer.SkinColors.Player.Scheme.BackColor)
                End Select
            Case 9
                scheme = BarImageRenderer.SkinColors.Elements.ScrollBar(renderer)
            Case 10, 14
                scheme = BarImageRenderer.SkinColors.Player.Scheme
            Case 15
                scheme = BarImageRenderer.SkinColors.Tooltip
                ' A tooltip scheme with no back colour falls back to the main panel scheme.
                If scheme.BackColor.IsEmpty Then scheme = BarImageRenderer.SkinColors.MainView.Panel.Scheme
            Case 16
                scheme = BarImageRenderer.SkinColors.Menu.Scheme
            Case 17
                scheme = BarImageRenderer.SkinColors.Bars(2).Inner.Fill.Scheme
            Case 20
                Dim current = PlaybackService.CurrentTrack()
                Dim artwork = ArtworkService2.ArtworkRetriever.GetArtwork()
                ' Without artwork the result is opaque mid-grey: alpha 255 and RGB 128,128,128,
                ' which is &HFF808080, or -8355712 as an Integer.
                If artwork Is Nothing Then Return Color.FromArgb(&H80, &H80, &H80).ToArgb

                ' The colour comes from the album cover hash store, keyed by the current track's
                ' key, sampling the artwork at the centre.
                Return ArtworkService2.AlbumCoverHashStore.GetColor(ArtworkService2.GetTrackKey(current), artwork, BarAlignment.Center).ToArgb
        End Select
        Select Case role
            Case ColorRole.Text
                Return scheme.BorderColor.ToArgb
            Case ColorRole.Background
                Return scheme.BackColor.ToArgb
            Case ColorRole.Foreground
                Return scheme.AccentColor.ToArgb
        End Select
        Return 0
    End Function

    Private Function IsOffline() As Boolean
        ' True exactly when the skin's BordersActive setting is False.
        Return Not Settings.SkinSettings.BordersActive
    End Function

    Private Function GetDefaultFont() As Font
        Return Fonts.BaseFont
    End Function

    ''' <summary>
    ''' Tags 1 to 218 map their catalog data type, with Date and Time both collapsing to DateTime.
    ''' Unknown types and out-of-range ids, including 0, fall back to Text.
    ''' </summary>
    Private Function GetTagDataType(ByVal tagId As Integer) As TagDataType
        If tagId > 0 AndAlso tagId <= 218 Then
            Select Case TagCache.GetDataType(CType(tagId, MusicBee.Media.TagCode))
                Case MusicBee.DataType.Number
                    Return TagDataType.Number
                Case MusicBee.DataType.Date, MusicBee.DataType.Time
                    Return TagDataType.DateTime
                Case MusicBee.DataType.Rating
                    Return TagDataType.Rating
            End Select
        End If
        Return TagDataType.Text
    End Function

    Private Function GetUserDataRoot() As String
        Return ArtSearchService.Storage.RootFolder
    End Function

    ''' <summary>
    ''' Returns Nothing unless a proxy is both enabled and set. Otherwise it returns the address
    ''' followed by NUL and then either a single NUL or user NUL password; for example, address A
    ''' with user u and password p gives A NUL u NUL p.
    ''' </summary>
    Private Function GetProxyString() As String
        If Not NetworkState.UseProxy OrElse NetworkState.Proxy Is Nothing Then Return Nothing
        ' Credentials must be Nothing or a NetworkCredential, because CType raises an exception
        ' for any other type.
        Dim credential = CType(NetworkState.Proxy.Credentials, NetworkCredential)

        Return NetworkState.Proxy.Address.ToString & vbNullChar & If(credential Is Nothing, vbNullChar, credential.UserName & vbNullChar & credential.Password)
    End Function

    ''' <summary>
    ''' Fills value for indices 1 to 40 and returns True; unknown indices return False and leave
    ''' value untouched.
    ''' </summary>
    Private Function GetPropertyValue(ByVal index As Integer, ByRef value As Object) As Boolean
        Select Case index
            Case 1
                ' Index 1 is always reported as False.
                value = False
            Case 2
                value = TagSettings.PreserveTimestamp
            Case 3
                value = AppSettings2.NetworkSettings.LastDownloadMoveToDirectory.ToString
            Case 4
                value = TagSettings.AutoTagSettings.ArtistGenreOnly
            Case 5
                value = TrackComparer.PrimaryKey
            Case 6
                value = TrackComparer.SecondaryKey
            Case 7
                value = AppSettings.PlayCountSettings.PlayPercent
            Case 8
                value = AppSettings.PlayCountSettings.PlaySecs
            Case 9
                value = AppSettings.PlayCountSettings.SkipPercent
            Case 10
                value = AppSettings.PlayCountSettings.SkipSecs
            Case 11 To 16, 29 To 32
                ' Indices 11 to 16 map to names 0 to 5 and 29 to 32 map to 6 to 9; for example, 30
                ' gives 30 - 23 = 7. value is set even when the result is False because the name
                ' is empty.
                value = AppSettings2.NetworkSettings.CustomLinkNames(index - If(index < 29, 11, 23))
                Return Not String.IsNullOrEmpty(DirectCast(value, String))
            Case 17 To 22, 33 To 36
                ' Indices 17 to 22 map to links 0 to 5 and 33 to 36 map to 6 to 9; for example, 34
                ' gives 34 - 27 = 7.
                value = AppSettings2.NetworkSettings.CustomLinks(index - If(index < 33, 17, 27))
                Return Not String.IsNullOrEmpty(DirectCast(value, String))
            Case 23 To 28, 37 To 40
                ' Indices 23 to 28 and 37 to 40 expand the same link templates, 0 to 5 and 6 to 9,
                ' against the playing track; with nothing playing the result is False and value is
                ' left as it was.
                Dim current = PlaybackService.CurrentTrack()
                If current Is Nothing Then Return False

                ' The template is formatted against a copy whose Artist is replaced by the primary
                ' artist key, so the playing track's own tags are not altered.
                Dim copy As New MediaFile
                current.CopyTagsTo(copy)
                copy.SetTagValue(MusicBee.Media.TagCode.Artist, current.GetPrimaryArtistKey())
                value = NamingTemplate.FormatUri(copy, AppSettings2.NetworkSettings.CustomLinks(index - If(index < 37, 23, 31)))
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Only a codec that is found and lossless yields a command line: the quoted executable path, a
    ''' space, then the preset's arguments. A relative path is placed under the program folder's
    ''' Codec subfolder, so "enc.exe" becomes the quoted &lt;ProgramFolder&gt;\Codec\enc.exe.
    ''' </summary>
    Private Function BuildCodecCommand(ByVal _codec As Integer, ByVal _tag As Integer) As String
        Dim info As TrackInfo
        If CodecLookup.TryGetCodec(CType(_codec, AudioFormat), info) AndAlso info.IsLossless Then
            Dim exePath As String = CStr(info.ExecutablePath)
            If Not FileServices.FileServices.PathUtility.IsRooted(exePath) Then exePath = AppEnvironment.ProgramFolder & "\Codec\" & exePath

            Return """" & exePath & """ " & info.FindTag(CType(_tag, EncodingPreset)).Arguments
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Tracks on portable devices are also added to the web track cache the first time they are
    ''' loaded here.
    ''' </summary>
    Private Function LoadTrack(ByVal file As FilePath2) As MediaFile
        Dim track = TrackLibrary.GetTrack(file)
        If file.GetPathKind() = FileKind2.PortableDevice AndAlso Not TrackLibrary.WebTrackCache.IsCached(file) Then TrackLibrary.WebTrackCache.AddCached(track)
        Return track
    End Function

    Private Function GetTagHandle(ByVal fileUrl As String, ByVal tagId As Integer) As IntPtr
        Return Marshal.StringToHGlobalUni(GetTagValue(fileUrl, tagId))
    End Function

    ''' <summary>
    ''' A URL ending in "#" names a cue entry as path#index#. For "a.flac#3#", the search from the
    ''' second-last character finds the '#' at 6, the index text is the single character at 7, "3",
    ''' and the path is "a.flac".
    ''' </summary>
    Private Function GetTagValue(ByVal fileUrl As String, ByVal tagId As Integer) As String
        If String.IsNullOrEmpty(fileUrl) Then Return Nothing

        Dim track As MediaFile
        If Not fileUrl.EndsWith("#") Then
            track = LoadTrack(CType(ResolvePath(fileUrl), FilePath2))
        Else
            Dim separator = fileUrl.LastIndexOf("#"c, fileUrl.Length - 2)
            Dim cueIndex As Integer
            ' An index that does not parse leaves cueIndex at 0.
            Integer.TryParse(fileUrl.Substring(separator + 1, fileUrl.Length - separator - 2), cueIndex)
            track = CueSheetCache.GetCueTrackFile(LoadTrack(CType(fileUrl.Substring(0, separator), FilePath2)), cueIndex)
        End If
        Return FormatTagValue(track, tagId)
    End Function

    ''' <summary>
    ''' Resolves the track the same way as GetTagValue, except that a cue entry is loaded straight
    ''' from TrackLibrary, cloned, and given the full URL with its "#index#" suffix as its Path. It
    ''' then formats every requested id into values in the same order.
    ''' </summary>
    Private Function GetTagValues(ByVal fileUrl As String, ByVal tagIds As Integer(), ByRef values As String()) As Boolean
        If String.IsNullOrEmpty(fileUrl) Then Return False

        Dim track As MediaFile
        If Not fileUrl.EndsWith("#") Then
            track = LoadTrack(CType(ResolvePath(fileUrl), FilePath2))
        Else
            Dim separator = fileUrl.LastIndexOf("#"c, fileUrl.Length - 2)
            Dim cueIndex As Integer
            Integer.TryParse(fileUrl.Substring(separator + 1, fileUrl.Length - separator - 2), cueIndex)
            track = CueSheetCache.GetCueTrackFile(TrackLibrary.GetTrack(CType(fileUrl.Substring(0, separator), FilePath2)), cueIndex).Clone()
            track.Path = CType(fileUrl, FilePath2)
        End If

        ' ReDim makes values exactly as long as tagIds; an empty tagIds gives an empty array and
        ' still returns True.
        ReDim values(tagIds.Length - 1)
        For i = 0 To tagIds.Length - 1
            values(i) = FormatTagValue(track, tagIds(i))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Ids of 0 or less are negated to select file properties, so -14 gives the play count; 0 and
    ''' any unlisted negative id return Nothing. Dates come out as local-time ticks, or "0" when
    ''' unset, and unset replay gains come out as an empty string. Positive ids up to 218 read tags,
    ''' with a few special cases.
    ''' </summary>
    Private Function FormatTagValue(ByVal track As MediaFile, ByVal tagId As Integer) As String
        If tagId <= 0 Then
            Select Case -tagId
                Case 14
                    Return track.PlayCount.ToString
                Case 13
                    Return If(track.LastPlayed <> Nothing, track.LastPlayed.ToLocalTime.Ticks.ToString, "0")
                Case 7
                    Return track.FileSizeCache.ToString
                Case 16
                    Return (track.GetDurationValue().Milliseconds * 10000).ToString
                Case 11
                    Return track.DateModified.Ticks.ToString
                Case 12
                    Return If(track.DateAdded <> Nothing, track.DateAdded.ToLocalTime.Ticks.ToString, "0")
                Case 10
                    Return track.Bitrate.Kbps.ToString
                Case 8
                    Return track.GetChannelCount().ToString
                Case 9
                    Return track.GetSampleRate().ToString
                Case 94
                    Dim trackGain = track.GetReplayGain(SourceKind.Track)
                    Return If(trackGain.IsUnset(), "", WavHeader.FromDecibels(trackGain.GetDecibels()).ToString)
                Case 95
                    Dim albumGain = track.GetReplayGain(SourceKind.Album)
                    Return If(albumGain.IsUnset(), "", WavHeader.FromDecibels(albumGain.GetDecibels()).ToString)
                Case 32
                    Return ArtistData.ArtistBios.GetBiography(track.GetPrimaryArtistKey())
                Case Else
                    Return Nothing
            End Select
        End If
        If tagId > 218 Then Return Nothing
        ' Id 39 gives Title alone when Artist and AlbumArtist match ignoring case, so "abc" and
        ' "ABC" give just the title; otherwise it gives "Artist - Title".
        If tagId = 39 Then
            If String.Compare(track.GetTagValue(MusicBee.Media.TagCode.Artist), track.GetTagValue(MusicBee.Media.TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0 Then
                Return track.GetTagValue(MusicBee.Media.TagCode.Title)
            Else
                Return track.GetTagValue(MusicBee.Media.TagCode.Artist) & " - " & track.GetTagValue(MusicBee.Media.TagCode.Title)
            End If
        End If
        ' Id 59 joins the list under tag code 83 with TextUtilities.JoinSemicolon.
        If tagId = 59 Then Return TextUtilities.JoinSemicolon(track.GetTagList(CType(83, MusicBee.Media.TagCode)))
        If tagId = 18 Then
            Dim cue As CueSheet = CueSheetCache.GetOrLoadCue(track)
            If cue Is Nothing Then
                Return Nothing
            End If

            Dim text = cue.ToString
            ' Unless the sheet mode is Value, the first character of the cue text is dropped;
            ' SetTagValue's case 18 adds ChrW(SheetMode) in front when storing.
            Return If(cue.SheetMode = CueMode.Value, text, text.Substring(1))
        End If
        If tagId = 19 Then Return track.GetPrimaryArtistKey()
        If tagId = 20 Then
            Dim mappedName = SoundtrackMappings.GetMappedName(track)
            Return If(String.IsNullOrEmpty(mappedName), track.GetTagValue(MusicBee.Media.TagCode.Album), mappedName)
        End If
        If tagId = 21 Then Return track.LoadState.ToString
        If tagId = 40 Then
            ' Id 40 locates the first artwork. With none it returns Nothing; embedded art returns
            ' the track's own path; a link with no path yields a folder image only when the
            ' FolderThumb flag is set; otherwise it returns the link's path.
            If track.Artwork.GetCount() = 0 Then Return Nothing
            Dim link = track.Artwork(0)
            If link.IsEmbeddedInFile() Then
                Return track.Path.ToString
            ElseIf link.GetPath().IsEmpty() Then
                Return If((link.EmbedMode And ArtworkSource2.FolderThumb) = 0, Nothing, CStr(TempFiles.GetFolderImage(track)))
            Else
                Return link.GetPath().ToString
            End If
        End If
        Return track.GetTagValue(CType(tagId, MusicBee.Media.TagCode))
    End Function

    ''' <summary>
    ''' Writes one tag into a cloned MediaFile under _syncLock. The clone is kept either in
    ''' _cachedItems, which writeOriginal selects, or in _pendingByTrack. It returns False for an
    ''' empty URL, for tagId outside 0 to 218, when CacheEnabled is off, and for the rejected values
    ''' noted below.
    ''' </summary>
    Private Function SetTagValue(ByVal fileUrl As String, ByVal tagId As Integer, ByVal value As String) As Boolean
        If String.IsNullOrEmpty(fileUrl) OrElse tagId < 0 OrElse tagId > 218 OrElse Not CacheEnabled Then Return False

        Dim track As MediaFile
        Dim file = CType(ResolvePath(fileUrl), FilePath2)
        Dim writeOriginal As Boolean   'by default, write to the original metadata instance if exists
        SyncLock _syncLock
            writeOriginal = True
            If file.GetPathKind() = FileKind2.PortableDevice Then
                writeOriginal = False
            ElseIf (tagId = 12 OrElse tagId = 14 OrElse tagId = 15 OrElse tagId = 13 OrElse tagId = 76 OrElse tagId = 27) AndAlso Not _cachedItems.ContainsKey(file) Then
                writeOriginal = False
            Else
                ' A custom-tag slot below 20 whose name is empty also goes to pending when the
                ' file is not already cached.
                Dim slot = TagReader.MediaCatalog.CustomTags.GetSlot(CType(tagId, MusicBee.Media.TagCode))
                If slot <> -1 AndAlso slot < 20 AndAlso String.IsNullOrEmpty(TagReader.MediaCatalog.CustomTags.Names(slot)) AndAlso Not _cachedItems.ContainsKey(file) Then writeOriginal = False
            End If

            If writeOriginal Then
                ' A file already in pending is moved into the cached set, so one clone carries
                ' both sets of edits; otherwise the cached clone is reused or a fresh clone is
                ' loaded.
                If Not _pendingByTrack.TryGetValue(file, track) Then
                    If Not _cachedItems.TryGetValue(file, track) Then
                        track = LoadTrack(file).Clone()
                        _cachedItems.Add(file, track)
                    End If
                Else
                    _pendingByTrack.Remove(file)
                    _cachedItems.Add(file, track)
                End If
            Else
                If Not _pendingByTrack.TryGetValue(file, track) Then
                    track = LoadTrack(file).Clone()
                    _pendingByTrack.Add(file, track)
                End If
            End If

            Select Case tagId
                Case 32
                    ' Setting Artist clears the separate ArtistPeople value so the two cannot
                    ' disagree.
                    track.ClearTag(MusicBee.Media.TagCode.ArtistPeople)
                    track.SetTagValue(MusicBee.Media.TagCode.Artist, value)
                Case 33
                    ' An empty value, or one equal to the current Artist followed by NUL, clears
                    ' ArtistPeople; with Artist "X", the value "X" & NUL clears it.
                    If String.IsNullOrEmpty(value) OrElse String.Compare(value, track.GetTagValue(MusicBee.Media.TagCode.Artist) & vbNullChar, StringComparison.Ordinal) = 0 Then
                        track.ClearTag(MusicBee.Media.TagCode.ArtistPeople)
                    Else
                        track.SetTagValue(MusicBee.Media.TagCode.ArtistPeople, value)
                    End If
                Case 43
                    track.ClearTag(MusicBee.Media.TagCode.ComposerPeople)
                    track.SetTagValue(MusicBee.Media.TagCode.Composer, value)
                Case 89
                    If String.IsNullOrEmpty(value) OrElse String.Compare(value, track.GetTagValue(MusicBee.Media.TagCode.Composer) & vbNullChar, StringComparison.Ordinal) = 0 Then
                        track.ClearTag(MusicBee.Media.TagCode.ComposerPeople)
                    Else
                        track.SetTagValue(MusicBee.Media.TagCode.ComposerPeople, value)
                    End If
                Case 59
                    ' A single-entry value goes to Genre as is, with GenreSplits emptied. With
                    ' several entries, Genre gets the first and GenreSplits gets all of them
                    ' NUL-joined.
                    Dim genres = TextUtilities.SplitList(value)
                    If genres.Length <= 1 Then
                        track.SetTagValue(MusicBee.Media.TagCode.Genre, value)
                        track.SetTagValue(MusicBee.Media.TagCode.GenreSplits, "")
                    Else
                        track.SetTagValue(MusicBee.Media.TagCode.Genre, genres(0))
                        track.SetTagValue(MusicBee.Media.TagCode.GenreSplits, TextUtilities.JoinWithChar(genres, CChar(vbNullChar)))
                    End If
                Case 76
                    ' Love and ban: "l", "L", "b" and "B" set the flag, and empty clears it. The
                    ' three lfm codes run the now-playing toggle only when the state needs
                    ' changing, then drop the track from pending. Any other value returns False
                    ' after the track has already been placed in a set.
                    Select Case value
                        Case "l", "L"
                            track.SetTagValue(MusicBee.Media.TagCode.RatingLoveBan, "L")
                        Case "b", "B"
                            track.SetTagValue(MusicBee.Media.TagCode.RatingLoveBan, "B")
                        Case "", Nothing
                            track.SetTagValue(MusicBee.Media.TagCode.RatingLoveBan, "")
                        Case "Llfm" 'toggle love
                            If track.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "L" Then Exit Select
                            ExecuteCommand(MusicBee.ApplicationCommand.RatingNowPlayingToggleLove)
                            _pendingByTrack.Remove(track.Path)
                        Case "Blfm" 'toggle ban
                            If track.GetTagValue(MusicBee.Media.TagCode.RatingLoveBan) = "B" Then Exit Select
                            ExecuteCommand(MusicBee.ApplicationCommand.RatingNowPlayingToggleBan)
                            _pendingByTrack.Remove(track.Path)
                        Case "lfm" 'unlove
                            If Not track.HasTagValue(MusicBee.Media.TagCode.RatingLoveBan) Then Exit Select
                            ExecuteCommand(MusicBee.ApplicationCommand.RatingNowPlayingToggleLove)
                            _pendingByTrack.Remove(track.Path)
                        Case Else
                            Return False
                    End Select
                Case 75, 104 '0 -> 100
                    ' -1 means clear. Values from 0 to 5 are stars scaled by 20, values above 5 up
                    ' to 100 are used as is, and anything negative, above 100 or unparseable is
                    ' rejected. For example, "3.5" gives 70, which with half ratings disabled
                    ' becomes Truncate(80 / 20) * 20 = 80.
                    Dim rating = -1.0
                    If Not String.IsNullOrEmpty(value) Then
                        If Not Double.TryParse(value, rating) OrElse rating < 0 Then Return False

                        If rating <= 5 Then
                            rating *= 20
                        ElseIf rating > 100 Then
                            Return False
                        End If
                    End If
                    If rating <> -1 AndAlso TagSettings.TagWriteSettings.DisableHalfRatings Then rating = Math.Truncate((rating + 10) / 20) * 20
                    If tagId = 75 Then
                        track.SetRating(CInt(rating))
                    Else
                        track.SetTagValue(CType(104, MusicBee.Media.TagCode), CInt(rating).ToString)
                    End If
                Case 63
                    ' The no-lyrics mark is set only for "MarkNoLyrics", compared ignoring case;
                    ' any other value clears it.
                    track.SetLyricsN(String.Compare(value, "MarkNoLyrics", StringComparison.OrdinalIgnoreCase) = 0)
                Case 114
                    ' Existing lyric flags stay set, and the new value adds synched or plain. MP3
                    ' files store LRC text as SynchronisedLyrics; every other format stores it in
                    ' Lyrics.
                    Dim hasLyrics = track.HasLyricsY()
                    Dim hasSynched = track.HasSynchedLyrics()
                    Dim isLrc As Boolean = LrcParser.IsLrc(value)
                    If isLrc Then hasSynched = True Else hasLyrics = True
                    If TagReader.GetFormat(track.Path) <> AudioFormat.Mp3 Then
                        track.SetTagValue(MusicBee.Media.TagCode.Lyrics, value)
                    Else
                        track.SetTagValue(If(Not isLrc, MusicBee.Media.TagCode.Lyrics, MusicBee.Media.TagCode.SynchronisedLyrics), value)
                    End If
                    track.SetLyricsFlags(hasLyrics, hasSynched)
                Case 14
                    ' UShort.TryParse stores 0 on failure, so text that is not a number, or a
                    ' value above 65535, resets the count.
                    UShort.TryParse(value, track.PlayCount)
                Case 15
                    UShort.TryParse(value, track.SkipCount)
                Case 13
                    ' The date is parsed as local time and stored as UTC. Unlike most cases, the
                    ' parse result is returned, and a failed parse leaves the date at Nothing.
                    Dim parsed = Date.TryParse(value, track.LastPlayed)
                    If track.LastPlayed <> Nothing Then track.LastPlayed = track.LastPlayed.ToUniversalTime
                    Return parsed
                Case 12
                    Dim parsed = Date.TryParse(value, track.DateAdded)
                    If track.DateAdded <> Nothing Then track.DateAdded = track.DateAdded.ToUniversalTime
                    Return parsed
                Case 56
                    track.SetTagValue(MusicBee.Media.TagCode.EpisodeDate, value)
                    ' Only PlaylistEntry tracks also have their parsed episode date cached.
                    If TypeOf track Is PlaylistEntry Then Date.TryParse(value, CType(track, PlaylistEntry).EpisodeDateCache) 'set cache value

                Case 18
                    Dim cue = CueSheetCache.GetOrLoadCue(track)
                    If cue IsNot Nothing Then
                        ' Cue text is written only when a cue sheet exists, prefixed with the mode
                        ' character unless the mode is Value. The track is then put in the pending
                        ' set and the sheet is saved.
                        track.SetTagValue(CType(18, MusicBee.Media.TagCode), If(cue.SheetMode = CueMode.Value, value, ChrW(cue.SheetMode) & value))
                        _pendingByTrack(file) = track
                        CueSheetCache.SaveCueSheet(track, Nothing)
                    End If
                Case Else
                    track.SetTagValue(CType(tagId, MusicBee.Media.TagCode), value)
            End Select
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Slot 0 returns a numeric id stored in the FilePersistentId tag as an entry marked with
    ''' ChrW(255), the "ÿ" prefix, and allocates one on first request. Slots 1 to 16 read entries
    ''' from tag 27 marked with ChrW(slot). Any other slot, or a file not in the library, gives
    ''' Nothing.
    ''' </summary>
    Private Function GetFilePersistentId(ByVal fileUrl As String, ByVal slot As Integer) As String
        If slot = 0 Then
            SyncLock _staticLock
                If _activeSlot = -1 Then
                    'scan for the max song id
                    TrackLibrary.ForEachTrack(Sub(tracks)
                                                  ' Finds the largest ÿ-prefixed number among all
                                                  ' tracks' id entries.
                                                  For Each item In tracks
                                                      Dim ids = item.GetTagValue(MusicBee.Media.TagCode.FilePersistentId)
                                                      If ids.Length <= 0 Then Continue For

                                                      For Each id In ids.Split(ControlChars.NullChar)
                                                          Dim result As Integer
                                                          If id.StartsWith("ÿ") AndAlso Integer.TryParse(id.Substring(1), result) AndAlso result > _activeSlot Then _activeSlot = result
                                                      Next
                                                  Next
                                                  ' After the scan the counter moves one past the
                                                  ' largest value seen; if no ids exist it goes from
                                                  ' -1 to 0.
                                                  _activeSlot += 1
                                              End Sub)
                End If
                Dim track As MediaFile
                If TrackLibrary.TryGetTrack(CType(fileUrl, FilePath2), track) Then
                    Dim ids = track.GetTagValue(MusicBee.Media.TagCode.FilePersistentId)
                    If ids.Length > 0 Then
                        For Each id In ids.Split(ControlChars.NullChar)
                            ' An id that already exists is returned without its marker and nothing
                            ' is written.
                            If id.StartsWith("ÿ") Then Return id.Substring(1)
                        Next
                    End If

                    Dim newId = _activeSlot.ToString
                    _activeSlot += 1

                    ' The new id is appended while other entries are kept, and the library is
                    ' flagged dirty so the change is persisted.
                    track.SetTagValue(MusicBee.Media.TagCode.FilePersistentId, BuildTagString(ids, 255, newId))
                    TrackLibrary.SetDirty(True)
                    Return newId
                End If
            End SyncLock
        ElseIf slot > 0 AndAlso slot <= 16 Then
            Dim userTags = GetTagValue(fileUrl, 27)
            If Not String.IsNullOrEmpty(userTags) Then
                For Each entry In userTags.Split(ControlChars.NullChar)
                    If entry.StartsWith(ChrW(slot)) Then Return entry.Substring(1)
                Next
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the tag 27 string with this slot's entry replaced and writes it through
    ''' SetTagValue, which keeps it pending unless the file is already cached. Slots outside 1 to 16
    ''' return False.
    ''' </summary>
    Private Function SetUserTag(ByVal fileUrl As String, ByVal slot As Integer, ByVal value As String) As Boolean
        If slot >= 1 AndAlso slot <= 16 Then
            Return SetTagValue(fileUrl, 27, BuildTagString(GetTagValue(fileUrl, 27), slot, value))
        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes every entry that starts with ChrW(code) and appends ChrW(code) &amp; value at the
    ''' end. For example, ChrW(1)a NUL ChrW(2)b with code 1 and value c becomes ChrW(2)b NUL
    ''' ChrW(1)c. An empty value still leaves a marker-only entry.
    ''' </summary>
    Private Function BuildTagString(ByVal existing As String, ByVal code As Integer, ByVal value As String) As String
        value = ChrW(code) & value
        If Not String.IsNullOrEmpty(existing) Then
            Dim kept As String = ""
            For Each entry In existing.Split(ControlChars.NullChar)
                If Not entry.StartsWith(ChrW(code)) Then kept = If(kept.Length = 0, entry, kept & vbNullChar & entry)
            Next
            If kept.Length > 0 Then value = kept & vbNullChar & value
        End If
        Return value
    End Function
#End Region

End Class
