' Shows details and artwork for either the playing track or the merged set of selected tracks,
' leaving loading, measuring, painting and hit-testing to a TrackInfoRenderer. Playback events and
' the SetPlayingFile, SetSelectedFiles and RefreshFiles calls update activeFile and clear the
' cache fields, but the renderer is reloaded only while the panel is initialised and visible;
' otherwise OnVisibleChanged loads it later. UpdateConfiguration copies settings into
' panelSettings, which the renderer shares, and on its first call it initialises the panel and
' shows the current media. Mouse input goes to the renderer, whose returned tags become
' navigation, filter, rating or file commands, and a picture context menu feeds index changes back
' into a reload.
Imports MusicBee.Media

Friend Class TrackInfoPanel
    Inherits MusicBee.Controls.Panel
    Implements IConfigurableTrackSourcePanel

    Protected ReadOnly containerId As PanelContainer
    ''' <summary>
    ''' Draws, measures and hit-tests the track details; every mouse and paint event below is routed
    ''' through it.
    ''' </summary>
    Protected ReadOnly renderer As TrackInfoRenderer = New TrackInfoRenderer(Me)

    ''' <summary>
    ''' Assigned to renderer.Settings in UpdateConfiguration, so both work from the same object
    ''' afterwards.
    ''' </summary>
    Private panelSettings As TrackInfoPanelSettings = Nothing
    ''' <summary>
    ''' The playing file, or FileHelper.Join of the selected files when the source is
    ''' SelectedTracks.
    ''' </summary>
    Protected activeFile As MediaFile = Nothing
    Protected selectedFiles As List(Of MediaFile)

    ''' <summary>
    ''' Id of the last playing file that was loaded; -1 means none, so the next playing file always
    ''' reloads.
    ''' </summary>
    Private lastCachedFileUniqueId As Long = -1
    ''' <summary>
    ''' True once the renderer holds the current activeFile; False means a load is pending until the
    ''' panel is visible.
    ''' </summary>
    Private cachedTrackInfoValid As Boolean = False
    ''' <summary>
    ''' Tooltip text for the artwork, filled lazily on hover; Nothing forces it to be fetched again.
    ''' </summary>
    Private cachedPictureInfo As String = Nothing

    Private drawingArea As Size
    Private artworkContextMenu As MusicBee.Controls.PictureContextMenu
    ''' <summary>
    ''' Which of the file's pictures is shown; reset to 0 whenever a different playing file arrives.
    ''' </summary>
    Private pictureIndex As Integer = 0

    Public Sub New(ByVal containerId As PanelContainer)
        MyBase.New(ControlClassId.TrackInformation)
        Me.containerId = containerId
        Colors = Settings.CurrentTheme.Colors.Panel.SubPanelBody
        HoverTimeout = 750
        ScrollBarColors = Settings.CurrentTheme.Colors.TrackInfoPanelScrollBar
        AutoHideScrollBars = True
        ScrollBars = Windows.Forms.ScrollBars.Vertical
        ShowBorders = False
        TabStop = False

        ' These are shared events, so each handler added here is removed in Dispose.
        ' StreamMetadataChanged goes to the same handler as PlayStarted, because SetPlayingFile
        ' reloads continuous streams even when their id is unchanged.
        AddHandler PlayManager.Ready, AddressOf Me.PlayManager_Ready
        AddHandler PlayManager.StreamMetadataChanged, AddressOf Me.PlayManager_PlayStarted
        AddHandler PlayManager.PlayStarted, AddressOf Me.PlayManager_PlayStarted
        AddHandler AlbumArtworkManager.NowPlaying.PictureRotated, AddressOf NowPlaying_PictureRotated

        ' Slots 0 to 2 hold the fixed links; slots 3 to 12 are filled from the custom link
        ' settings in UpdateConfiguration.
        renderer.WebLinkNames(0) = Localisation.GetTranslation("Main.msg.apoW", "artist profile on Wikipedia")
        renderer.WebLinkNames(1) = Localisation.GetTranslation("Main.msg.anoGN", "artist news on Google News")
        renderer.WebLinkNames(2) = Localisation.GetTranslation("Main.msg.mboH", "music blogs on Hypem.com")
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Must mirror the subscriptions made in the constructor, otherwise the shared events would
        ' keep calling into a disposed panel.
        RemoveHandler PlayManager.Ready, AddressOf Me.PlayManager_Ready
        RemoveHandler PlayManager.StreamMetadataChanged, AddressOf Me.PlayManager_PlayStarted
        RemoveHandler PlayManager.PlayStarted, AddressOf Me.PlayManager_PlayStarted
        RemoveHandler AlbumArtworkManager.NowPlaying.PictureRotated, AddressOf NowPlaying_PictureRotated
        If artworkContextMenu IsNot Nothing Then artworkContextMenu.Dispose()
        renderer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
        ' Computed before Initialise runs, so the first call can also load the current media at
        ' the end.
        Dim isFirstCall As Boolean = Not isInitialised
        If isFirstCall Then Initialise()
        ' The now playing panel always follows the playing track, whatever source is configured.
        panelSettings.DetailsSource = If(containerId = PanelContainer.NowPlayingPanel, TrackDisplaySource.PlayingTracks, Settings.PanelConfiguration.TrackInformationPanel.TrackSource)
        panelSettings.Details = Settings.PanelConfiguration.TrackInformationPanel.Details
        panelSettings.ArtworkSize = Settings.PanelConfiguration.TrackInformationPanel.ArtworkSize
        panelSettings.DisableResetTextPositionAfterPicture = False

        ' Each container overrides size, location and linking; only the default branch sizes
        ' artwork from the panel width.
        Select Case containerId
            Case PanelContainer.NowPlayingPopup
                ' The popup uses a fixed artwork size and turns off the clickable links.
                panelSettings.ArtworkSize = Display.DpiScaledPx(100)
                panelSettings.DisableLinking = True
            Case PanelContainer.NowPlayingWindow
                ' The window allows only Overlay or ImageBeforeText; any other configured location
                ' becomes ImageBeforeText.
                panelSettings.ArtworkLocation = If(Settings.PanelConfiguration.TrackInformationPanel.ArtworkLocation = TextImageRelation.Overlay, TextImageRelation.Overlay, TextImageRelation.ImageBeforeText)
                panelSettings.ArtworkSize = Display.GetDpiScaledWidth(130)
                panelSettings.DisableLinking = True
                panelSettings.DisableResetTextPositionAfterPicture = True
            Case Else
                panelSettings.ArtworkLocation = Settings.PanelConfiguration.TrackInformationPanel.ArtworkLocation
                ' A size of 0 means automatic, and it is computed only for side-by-side layouts;
                ' other locations keep 0.
                If panelSettings.ArtworkSize = 0 Then
                    Select Case Settings.PanelConfiguration.TrackInformationPanel.ArtworkLocation
                        Case TextImageRelation.ImageBeforeText, TextImageRelation.TextBeforeImage
                            panelSettings.ArtworkSize = ClientSize.Width * 35 \ 100
                            ' Growth beyond the cap is damped to a third. Example, if
                            ' DpiScaledPx(90) returns 90: width 400 gives 400 * 35 \ 100 = 140,
                            ' then 90 + (140 - 90) \ 3 = 106.
                            If panelSettings.ArtworkSize > Display.DpiScaledPx(90) Then panelSettings.ArtworkSize = Display.DpiScaledPx(90) + (panelSettings.ArtworkSize - Display.DpiScaledPx(90)) \ 3
                    End Select
                End If
        End Select

        ' Web links are set up only for the main window and the now playing window; other
        ' containers leave the renderer's flags untouched.
        If containerId = PanelContainer.MainApplication OrElse containerId = PanelContainer.NowPlayingWindow Then
            renderer.WebLinkEnabled(0) = Settings.PanelConfiguration.TrackInformationPanel.ShowWikipediaLink
            renderer.WebLinkEnabled(1) = Settings.PanelConfiguration.TrackInformationPanel.ShowGoogleLink
            renderer.WebLinkEnabled(2) = Settings.PanelConfiguration.TrackInformationPanel.ShowHypemLink
            ' Ten custom links, n = 0 to 9, go into renderer slots 3 to 12 after the three fixed
            ' links.
            For n As Integer = 0 To 9
                renderer.WebLinkEnabled(n + 3) = Settings.PanelConfiguration.TrackInformationPanel.ShowCustomWebLink(n)
                renderer.WebLinkUrls(n + 3) = Settings.EnvironmentConfiguration.Internet.CustomWebLink(n)
                renderer.WebLinkNames(n + 3) = Settings.EnvironmentConfiguration.Internet.CustomWebLinkName(n)
            Next
        End If

        renderer.Colors = Colors.Default
        renderer.Settings = panelSettings

        ' Remeasures only if information is already loaded; otherwise a later LoadTrackInformation
        ' measures it.
        RefitControls()
        If isFirstCall Then
            Dim file As MediaFile = Player.CurrentMedia
            ' SetPlayingFile stores the file only when the source is PlayingTracks.
            If file IsNot Nothing Then SetPlayingFile(file)
        End If
    End Sub

    Public Overridable Property TrackDisplaySource As TrackDisplaySource Implements IConfigurableTrackSourcePanel.TrackDisplaySource
        Get
            Return panelSettings.DetailsSource
        End Get
        Set(ByVal value As TrackDisplaySource)
            panelSettings.DetailsSource = value
            renderer.Settings.DetailsSource = value
            ' Any source other than PlayingTracks clears the selection; SetSelectedFiles does
            ' nothing unless the source is SelectedTracks.
            If Not value = TrackDisplaySource.PlayingTracks Then
                SetSelectedFiles(Nothing)
            Else
                SetPlayingFile(Player.CurrentMedia)
            End If
        End Set
    End Property

    Protected Overrides Sub OnLayoutSizeChanged()
        MyBase.OnLayoutSizeChanged()
        ' Skipped before the window handle exists.
        If IsHandleCreated Then RefitControls()
    End Sub

    Protected Sub RefitControls()
        ' Bounds are always updated, but the height measure needs loaded information and sets the
        ' vertical scroll range.
        renderer.Bounds = New Rectangle(0, 0, Width, Height)

        If cachedTrackInfoValid Then
            drawingArea = renderer.MeasureTrackInformation(TrackInfoRendererAction.CalculateRequiredHeight, Nothing)
            AutoScrollHeight = drawingArea.Height
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        ' Performs the load that was skipped while the panel was hidden.
        If isInitialised AndAlso Visible AndAlso Not cachedTrackInfoValid Then LoadTrackInformation()
        MyBase.OnVisibleChanged(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As Windows.Forms.PaintEventArgs)
        ' Draws into an off-screen buffer: the background fill first, then the renderer offset by
        ' the vertical scroll position.
        Win32.drawingBuffer.Render(e.Graphics, Sub(g As Graphics)
                                                   Colors.Default.FillRectangle(g, e.ClipRectangle)
                                                   renderer.OnPaint(New Windows.Forms.PaintEventArgs(g, e.ClipRectangle), VerticalScrollPosition)
                                               End Sub, New Rectangle(0, 0, Width, Height), e.ClipRectangle)
    End Sub

    Protected Overrides Sub OnMouseHover(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Nothing means no tooltip; an empty string means the artwork is under the cursor and the
        ' picture information should be shown.
        Dim tooltipText As String = renderer.OnMouseHover(e)
        If tooltipText IsNot Nothing Then
            If tooltipText = String.Empty Then
                ' The playing source asks the now playing artwork manager; otherwise it looks up
                ' activeFile's picture at pictureIndex.
                If cachedPictureInfo Is Nothing Then cachedPictureInfo = If(TrackDisplaySource = TrackDisplaySource.PlayingTracks, AlbumArtworkManager.NowPlaying.GetPictureInformation(), AlbumArtworkManager.GetPictureInformation(activeFile, pictureIndex))
                tooltipText = cachedPictureInfo
            End If

            ' Empty picture information shows no tooltip.
            If tooltipText.Length > 0 Then ShowToolTip(tooltipText)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)

        renderer.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)

        renderer.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
        ' Clicks on the artwork are handled first, so a left click on the picture does nothing.
        If renderer.PictureBounds.Contains(e.Location) Then
            If e.Button = Windows.Forms.MouseButtons.Right Then
                If artworkContextMenu Is Nothing Then
                    ' Created on first use and reused; it is disposed along with the panel.
                    artworkContextMenu = New MusicBee.Controls.PictureContextMenu(Me, AddressOf GetArtwork)
                    AddHandler artworkContextMenu.PictureIndexChanged, AddressOf artworkContextMenu_PictureIndexChanged
                End If
                ' Passes -1 as the index when the renderer has no image, and passes the selection
                ' only for non-playing sources.
                artworkContextMenu.SetImages(activeFile, TrackDisplaySource, If(Not renderer.HasImage, -1, pictureIndex), renderer.PictureSourcedFromWeb, If(TrackDisplaySource = TrackDisplaySource.PlayingTracks, Nothing, selectedFiles))
                artworkContextMenu.Show(Me, e.Location)
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
            Dim tag = renderer.OnMouseClick(e)
            Select Case tag.Code
                Case TagCode.Artist
                    If Not Settings.PanelConfiguration.TrackInformationPanel.LinkToFilter Then
                        MusicBeeMain.OpenArtistPage(tag.Value)
                    Else
                        ' LinkToFilter chooses between opening the artist page and filtering; the
                        ' artist filter uses ArtistPeople.
                        MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {TagCode.ArtistPeople, tag.Value}, Nothing)
                    End If
                Case TagCode.Album
                    If Not Settings.PanelConfiguration.TrackInformationPanel.LinkToFilter Then
                        ' Outside filter mode, an album click opens the page of the active file's
                        ' search artist.
                        MusicBeeMain.OpenArtistPage(activeFile.GetSearchArtist())
                    Else
                        MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {TagCode.Album, tag.Value}, Nothing)
                    End If
                Case TagCode.Rating
                    Dim rating As Double
                    If Double.TryParse(tag.Value, rating) Then
                        ' The clicked value is scaled by 20 and negatives become -1; for example
                        ' 3.5 is saved as 70.
                        FileManager.SaveRating(activeFile, If(rating < 0, -1, CInt(rating * 20)))
                        MusicBeeApplication.OnNotifyFilesUpdated({activeFile}, TagCode.Rating, False)
                    End If
                Case TagCode.RatingLoveBan
                    ' The flag is False when the current value is "B", or when it is empty and
                    ' Shift is held; it is True for any other non-empty value, or an empty value
                    ' without Shift.
                    MusicBeeApplication.Commands.ToggleLoveBan({activeFile}, (Not activeFile(TagCode.RatingLoveBan) = "B") AndAlso ((Not activeFile(TagCode.RatingLoveBan).Length = 0) OrElse Not (ModifierKeys = Keys.Shift)))
                Case TagCode.Origin
                    MusicBee.Net.WebClient.OpenLinkWithErrorHandling(tag.Value, True)
                Case TagCode.FileUrl
                    MusicBeeApplication.Commands.Invoke(ApplicationCommand.FileOpenWindowsExplorer, activeFile.Url, Nothing)
            End Select
        End If
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)

        ' Requires a file and an image, since GetArtwork reads from activeFile or the playing
        ' artwork.
        If renderer.PictureBounds.Contains(e.Location) AndAlso activeFile IsNot Nothing AndAlso renderer.HasImage Then
            MusicBee.Controls.PictureViewer.ShowPicture(MusicBeeApplication.ActiveWindow, Win32.SynchronisedBitmap.CreateFromImage(GetArtwork(), False), activeFile(TagCode.Album), True)
        End If
    End Sub

    Private Function GetArtwork() As BufferedData
        ' Selected tracks read from the file: index 0 uses the primary picture, indexes past the
        ' end give Nothing. Other sources use the now playing artwork.
        If panelSettings.DetailsSource = TrackDisplaySource.SelectedTracks Then
            If pictureIndex = 0 Then
                Return activeFile.GetPrimaryPictureData()
            Else
                Dim pictures As List(Of Picture) = activeFile.GetPictures()
                If pictureIndex >= pictures.Count Then Return Nothing
                Return pictures(pictureIndex).Data
            End If
        Else
            Dim bmp As Win32.SynchronisedBitmap = AlbumArtworkManager.NowPlaying.GetArtwork()
            If bmp IsNot Nothing Then Return bmp.GetData()
        End If
        Return Nothing
    End Function

    Private Sub artworkContextMenu_PictureIndexChanged(ByVal pictureIndex As Integer)
        ' Only the selected source acts on menu picks; the playing source changes pictures through
        ' NowPlaying_PictureRotated.
        If TrackDisplaySource = TrackDisplaySource.SelectedTracks Then
            cachedPictureInfo = Nothing
            Me.pictureIndex = pictureIndex
            renderer.ResetPicture()
            ' The last argument is True when more than one file is selected, matching
            ' LoadTrackInformation.
            renderer.Load(activeFile, pictureIndex, If(selectedFiles IsNot Nothing AndAlso selectedFiles.Count > 1, True, False))
            If Visible Then renderer.InvalidateArtwork()
        End If
    End Sub

    Private Sub NowPlaying_PictureRotated(ByVal pictureIndex As Integer, ByVal picture As Win32.SynchronisedBitmap)
        ' Rotation affects only the artwork, so the text is not reloaded and only the artwork area
        ' is repainted.
        If TrackDisplaySource = TrackDisplaySource.PlayingTracks Then
            cachedPictureInfo = Nothing
            Me.pictureIndex = pictureIndex
            renderer.ResetPicture()
            If Visible Then renderer.InvalidateArtwork()
        End If
    End Sub

    Public Sub RefreshFiles(ByVal files As IList(Of MediaFile), ByVal updatedField As TagCode)
        ' A Nothing list refreshes unconditionally; otherwise the playing file must be in the
        ' list, or for selections the list must overlap the selection.
        If (files Is Nothing) OrElse (TrackDisplaySource = TrackDisplaySource.PlayingTracks AndAlso FileHelper.IndexOfFile(files, activeFile) <> -1) OrElse (TrackDisplaySource = TrackDisplaySource.SelectedTracks AndAlso FileHelper.Intersects(files, selectedFiles)) Then
            ' Skipped only when the source is PlayingTracks, playback has started and activeFile
            ' is Nothing or a continuous stream.
            If ((activeFile IsNot Nothing) AndAlso activeFile.IsContinuousStream = False) OrElse (Player.PlayHasStarted = False OrElse TrackDisplaySource <> TrackDisplaySource.PlayingTracks) Then
                ' Joins the selection again so the merged values include the edited tags.
                If TrackDisplaySource = TrackDisplaySource.SelectedTracks Then activeFile = FileHelper.Join(selectedFiles, True)
                cachedPictureInfo = Nothing
                cachedTrackInfoValid = False
                If isInitialised AndAlso Visible Then LoadTrackInformation()
            End If
        End If
    End Sub

    Protected Sub SetPlayingFile(ByVal file As MediaFile)
        ' A Nothing file maps to -1, the same as the initial value, so a repeated Nothing does not
        ' reload.
        Dim cachedFileUniqueId As Long = If(file Is Nothing, -1, file.UniqueIdentifier)
        If TrackDisplaySource = TrackDisplaySource.PlayingTracks Then
            activeFile = file
            ' Streams always reload, because their metadata changes while their id stays the same.
            If (cachedFileUniqueId <> lastCachedFileUniqueId) OrElse ((file IsNot Nothing) AndAlso file.IsContinuousStream) Then
                lastCachedFileUniqueId = cachedFileUniqueId
                pictureIndex = 0
                cachedPictureInfo = Nothing
                cachedTrackInfoValid = False
                If isInitialised AndAlso Visible Then LoadTrackInformation()
            End If
        End If
    End Sub

    Private Sub IConfigurableTrackSourcePanel_SetPlayingFile(ByVal file As MediaFile) Implements IConfigurableTrackSourcePanel.SetPlayingFile
        SetPlayingFile(file)
    End Sub

    Protected Sub SetSelectedFiles(ByVal selectedFiles As List(Of MediaFile))
        If TrackDisplaySource = TrackDisplaySource.SelectedTracks Then
            ' Clears the remembered id so that switching back to PlayingTracks reloads even the
            ' same file.
            Me.lastCachedFileUniqueId = -1
            cachedTrackInfoValid = False
            cachedPictureInfo = Nothing
            activeFile = FileHelper.Join(selectedFiles, True)
            Me.selectedFiles = selectedFiles
            If isInitialised AndAlso Visible Then LoadTrackInformation()
        End If
    End Sub

    Private Sub IConfigurableTrackSourcePanel_SetSelectedFiles(ByVal selectedFiles As List(Of MediaFile)) Implements IConfigurableTrackSourcePanel.SetSelectedFiles
        SetSelectedFiles(selectedFiles)
    End Sub

    Protected Overrides Sub OnParentChanged(ByVal e As EventArgs)
        MyBase.OnParentChanged(e)
    End Sub

    Private Sub LoadTrackInformation()
        ' Set first, so RefitControls and OnVisibleChanged treat the information as loaded from
        ' here on.
        cachedTrackInfoValid = True
        renderer.ResetPicture()
        renderer.Bounds = New Rectangle(New Point(0, 0), Size)
        ' Picture state is reset before loading, and loading must come before the height measure
        ' that sets AutoScrollHeight.
        renderer.Load(activeFile, pictureIndex, (TrackDisplaySource = TrackDisplaySource.SelectedTracks AndAlso selectedFiles IsNot Nothing AndAlso selectedFiles.Count > 1))
        drawingArea = renderer.MeasureTrackInformation(TrackInfoRendererAction.CalculateRequiredHeight, Nothing)
        AutoScrollHeight = drawingArea.Height
        Invalidate()
    End Sub

    Private Sub LoadTrackInformationCompleted()
        cachedTrackInfoValid = True
    End Sub

    Private Sub PlayManager_Ready()
        ' On playback readiness, loads whichever source is active; selections are fetched again
        ' from the main window.
        If TrackDisplaySource <> TrackDisplaySource.SelectedTracks Then
            SetPlayingFile(Player.CurrentMedia)
        Else
            selectedFiles = MusicBeeMain.GetFiles(FileSelectMode.SelectedFiles)
            SetSelectedFiles(selectedFiles)
        End If
    End Sub

    ''' <summary>
    ''' Handles both PlayStarted and StreamMetadataChanged.
    ''' </summary>
    Private Sub PlayManager_PlayStarted(ByVal file As MediaFile)
        SetPlayingFile(file)
    End Sub
End Class
