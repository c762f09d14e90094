' Lets the user look up an album for a set of media files on web metadata services, choose a
' release, review album-level fields and artwork, pair each file with a track, and write the
' chosen tags back. Load merges the files into a working copy and may start a search. Each search,
' metadata lookup and artwork lookup runs on its own background thread and hands its result to the
' UI thread through MusicBeeApplication.Invoke. The metadata callback builds the files array and
' the disc/track lists, which the reorder handlers keep aligned with the track rows and
' actionButton_Click reads when saving. The action button becomes usable only after both the
' metadata and the artwork results for the selected release have arrived, in either order.
Imports System.Threading
Imports MusicBee.Media
Imports MusicBee.Media.WebServices
Imports MusicBee.Controls
Partial Class AlbumAutoTaggerPanel
    Inherits Controls.DesignerPanel

    ''' <summary>
    ''' Owning form; the panel sets its AcceptButton and CancelButton so Enter and Escape act on
    ''' this panel.
    ''' </summary>
    Private ReadOnly autoTagger As AlbumAutoTagger
    ''' <summary>
    ''' Set by Load: true when at least one loaded file is virtual and every virtual file shares one
    ''' Url. It decides whether the album artist check starts ticked, whether an unticked album
    ''' artist is cleared, and whether a cue sheet is updated on save.
    ''' </summary>
    Private isSingleVirtualFile As Boolean
    Private anyVirtualFiles As Boolean
    ''' <summary>
    ''' Clone of the first loaded file with tags joined from all files and no artwork; the artwork
    ''' chooser reads its album artist and album.
    ''' </summary>
    Private workingFile As MediaFile
    ''' <summary>
    ''' Holds at most one picture: the primary picture, only when every loaded file has one with
    ''' equal data. It is emptied as soon as a file has no artwork or different picture data.
    ''' </summary>
    Private ReadOnly workingPictures As New List(Of Picture)
    Private sourceFiles As IList(Of MediaFile)
    ''' <summary>
    ''' One slot per track row, so files(i) belongs to row i. A slot is Nothing where no file was
    ''' paired with that release track. Reordering swaps slots and rows together.
    ''' </summary>
    Private files As MediaFile()
    ''' <summary>
    ''' Worker threads for the release search, the track metadata and the artwork; Abort stops
    ''' whichever is still alive.
    ''' </summary>
    Private searchThread As Thread = Nothing
    Private metadataRetrievalThread As Thread = Nothing
    Private artworkRetrievalThread As Thread = Nothing
    ''' <summary>
    ''' Set when the metadata callback runs. Together with artworkCompleted it gates actionButton,
    ''' because each callback enables the button only if the other has already finished.
    ''' </summary>
    Private metadataSearchCompleted As Boolean = False
    ''' <summary>
    ''' Image bytes from the latest ShowArtwork result; saving falls back to them when albumPicture
    ''' is Nothing.
    ''' </summary>
    Private imageData As BufferedData
    Private artworkContextMenu As Controls.PictureBoxContextMenu
    Private artworkCompleted As Boolean = False
    ''' <summary>
    ''' Picture that is saved when artworkCheck is ticked. When albumPicturePropertiesSet is False,
    ''' saving first fills its save properties through ArtworkHelper.SetSaveArtworkToInformation.
    ''' </summary>
    Private albumPicture As Picture = Nothing
    Private albumPicturePropertiesSet As Boolean = False
    ''' <summary>
    ''' Suggested genres written by the metadata thread. The genre selector button and the
    ''' multi-genre combination in the metadata callback read them.
    ''' </summary>
    Private genres As String() = Nothing
    ''' <summary>
    ''' Latest artwork lookup result, passed to the picture chooser by artworkLink_Click; the link
    ''' is enabled only while it is not Nothing.
    ''' </summary>
    Private sourceArtwork As ArtworkInformation = Nothing
    ''' <summary>
    ''' Parallel per-disc lists built by the metadata callback: discLabels(d) is the disc label and
    ''' trackCounts(d) the number of tracks on that disc. trackLabels holds one track number per
    ''' release track, in sorted track order.
    ''' </summary>
    Private ReadOnly discLabels As New List(Of String)
    Private ReadOnly trackLabels As New List(Of String)
    Private ReadOnly trackCounts As New List(Of Integer)
    ''' <summary>
    ''' True when the first release track carries a disc number. The disc number box is then left
    ''' blank, because each saved file takes its disc label from discLabels instead.
    ''' </summary>
    Private multiDiscSupported As Boolean = False
    ''' <summary>
    ''' Snapshot of the joined tags taken before any editing, used by DisplayOriginalValue to show
    ''' how each proposed value differs.
    ''' </summary>
    Private originalFile As MediaFile
    Private ReadOnly checkColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly trackNoColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly artistColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly titleColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly timeColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly origTitleColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly origTimeColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly filenameColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly albumArtistColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly yearColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly albumTypeColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly countryColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly publisherColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly albumColumn As New Controls.ListView.ColumnHeader()
    Private ReadOnly sourceColumn As New Controls.ListView.ColumnHeader()

    ''' <summary>
    ''' Lets ShowArtwork be passed to MusicBeeApplication.Invoke with its two arguments packed in an
    ''' object array.
    ''' </summary>
    Private Delegate Sub ShowArtworkDelegate(sourceArtwork As ArtworkInformation, ex As Exception)

    ''' <summary>
    ''' Builds the columns, lines up the labels and fields for the current font and DPI, and wires
    ''' every event handler after ResumeLayout.
    ''' </summary>
    Public Sub New(parent As AlbumAutoTagger)
        Me.autoTagger = parent
        ' Layout is suspended so that the many position and size changes below are applied in a
        ' single pass at ResumeLayout.
        Me.SuspendLayout()
        InitializeComponent()
        albumSearchingLabel.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
        tracksSearchingLabel.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
        albumTypeColumn.Tag = "albumTypeColumn"
        albumTypeColumn.Text = "type"
        albumTypeColumn.Width = 80
        countryColumn.Tag = "countryColumn"
        countryColumn.Text = "country"
        countryColumn.Width = 45
        yearColumn.Tag = "yearColumn"
        yearColumn.Text = "year"
        yearColumn.Width = 45
        albumColumn.Tag = "albumColumn"
        albumColumn.Text = "album"
        albumColumn.Width = 205
        albumArtistColumn.Tag = "albumArtistColumn"
        albumArtistColumn.Text = "album artist"
        albumArtistColumn.Width = 120
        publisherColumn.Tag = "publisherColumn"
        publisherColumn.Text = "publisher"
        publisherColumn.Width = 115
        sourceColumn.Tag = "sourceColumn"
        sourceColumn.Text = "source"
        sourceColumn.Width = 65
        ' The column order here must match the order of the seven values built for each row in
        ' ExecuteSearch.
        matches.Columns = New Controls.ListView.ColumnHeader() {albumTypeColumn, countryColumn, yearColumn, albumColumn, albumArtistColumn, publisherColumn, sourceColumn}
        checkColumn.Text = ""
        checkColumn.Width = Display.DpiScaledPx(21)
        checkColumn.MinimumWidth = Display.DpiScaledPx(21)
        checkColumn.MaximumWidth = Display.DpiScaledPx(21)
        trackNoColumn.Text = ""
        trackNoColumn.Width = Display.GetFontScaledWidth(33)
        trackNoColumn.MinimumWidth = trackNoColumn.Width
        artistColumn.Tag = "artistColumn"
        artistColumn.Text = "artist"
        artistColumn.Width = Display.GetFontScaledWidth(122)
        titleColumn.Tag = "titleColumn"
        titleColumn.Text = "title"
        titleColumn.Width = Display.GetFontScaledWidth(160)
        timeColumn.Tag = "timeColumn"
        timeColumn.Text = "time  "
        timeColumn.TextAlign = HorizontalAlignment.Right
        timeColumn.Width = Display.GetFontScaledWidth(40)
        origTitleColumn.Tag = "origTitleColumn"
        origTitleColumn.Text = "original title"
        origTitleColumn.Width = Display.GetFontScaledWidth(115)
        origTimeColumn.Tag = "origTimeColumn"
        origTimeColumn.Text = "time "
        origTimeColumn.TextAlign = HorizontalAlignment.Right
        origTimeColumn.Width = Display.GetFontScaledWidth(40)
        filenameColumn.Tag = "filenameColumn"
        filenameColumn.Text = "filename"
        filenameColumn.Width = Display.GetFontScaledWidth(157)
        ' Track row columns by index: 0 check box, 1 disc/track number, 2 artist, 3 title, 4
        ' release time, 5 file title, 6 file time, 7 filename. DrawItem, QueryEditAllowed,
        ' SwapFiles and actionButton_Click all refer to these indexes.
        trackList.Columns = New Controls.ListView.ColumnHeader() {checkColumn, trackNoColumn, artistColumn, titleColumn, timeColumn, origTitleColumn, origTimeColumn, filenameColumn}
        message.Colors = Settings.CurrentTheme.Colors.FileListContent
        Localisation.SetTranslatedValues("aTag", Me.Controls)
        ' Fonts are scaled before any positions are measured, so the label widths read below
        ' already reflect the scaled font.
        ScaleToFont()
        artworkCheck.Top = artwork.Bottom + 2
        artworkLink.Top = artwork.Bottom + 2
        ' Both search fields move to the right of the wider label while keeping their right edge.
        ' For example, a label at Left 10 with width 60 gives fieldLeft 74; a field at Left 80 and
        ' Width 200 becomes Left 74 and Width 206, still ending at 280.
        Dim checkLeft As Integer = artwork.Right + Display.GetFontScaledWidth(45)
        Dim labelWidth As Integer = MusicBee.Controls.Form.GetWidth(New Win32Control() {searchForArtistLabel, searchForAlbumLabel})
        Dim fieldLeft As Integer = searchForArtistLabel.Left + labelWidth + 4
        Dim fieldWidth As Integer = searchForArtist.Width + searchForArtist.Left - fieldLeft
        searchForArtist.Left = fieldLeft
        searchForArtist.Width = fieldWidth
        searchForAlbum.Left = fieldLeft
        searchForAlbum.Width = fieldWidth
        ' The album-field check boxes form one column right of the artwork, and their text boxes
        ' start 2 px past the widest check box label.
        labelWidth = MusicBee.Controls.Form.GetWidth(New Win32Control() {albumArtistCheck, composerCheck, albumCheck, publisherCheck, discNoCheck, genreCheck})
        albumArtistCheck.Left = checkLeft
        composerCheck.Left = checkLeft
        albumCheck.Left = checkLeft
        publisherCheck.Left = checkLeft
        discNoCheck.Left = checkLeft
        genreCheck.Left = checkLeft
        fieldLeft = checkLeft + labelWidth + 2
        albumArtist.Left = fieldLeft
        composer.Left = fieldLeft
        album.Left = fieldLeft
        publisher.Left = fieldLeft
        discNo.Left = fieldLeft
        discOfLabel.Left = discNo.Right + 7
        discCount.Left = discOfLabel.Right
        ' The year box is right-aligned with the publisher box, with its check box placed 4 px to
        ' its left.
        year.Left = publisher.Right - year.Width
        yearCheck.Left = year.Left - yearCheck.Width - 4
        genre.Left = fieldLeft
        genre.AutoCompleteItems = ReferenceData.List(TagCode.Genre)
        genre.AutoCompleteMultiValue = True
        genre.AutoCompleteMode = AutoCompleteMode.Suggest
        matches.FitHeight(5, artwork)
        trackList.FitHeight(10)
        trackNoColumn.MaximumWidth = Display.GetFontScaledWidth(33)
        timeColumn.MaximumWidth = Display.GetFontScaledWidth(40)
        origTimeColumn.MaximumWidth = Display.GetFontScaledWidth(40)
        trackList.ReadOnly = False
        moveUpButton.Image = ImageGallery.MoveUpDownNull
        moveDownButton.Image = ImageGallery.MoveUpDownNull
        albumArtist.AutoCompleteItems = New String() {"Various Artists"}
        albumArtist.AutoCompleteMode = AutoCompleteMode.Suggest
        artworkContextMenu = New Controls.PictureBoxContextMenu(artwork, AddressOf artworkContextMenu_SearchBegin, AddressOf artworkContextMenu_SearchComplete, Nothing)
        artworkContextMenu.Tag = artwork
        artwork.ContextMenuStrip = artworkContextMenu
        artworkLink.Font = Fonts.Underline
        optionsMenuItem.Text = Localisation.GetTranslation("Tag.ctl.Settings", "Settings")
        ' An empty field list is seeded with every field this panel can write, so that a fresh
        ' configuration writes them all.
        If Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Count = 0 Then
            Settings.DialogWindowConfiguration.AutoTag.AlbumFields.AddRange(New TagCode() {TagCode.Artwork, TagCode.Artist, TagCode.Title, TagCode.Album, TagCode.Year, TagCode.Genre, TagCode.AlbumArtist, TagCode.Publisher, TagCode.Composer, TagCode.TrackNo, TagCode.TrackCount, TagCode.DiscNo, TagCode.DiscCount})
        End If
        selectAllCheck.Checked = True
        selectAllCheck.Left = trackList.Left + 5
        errorProvider.SetIconAlignment(albumArtist, ErrorIconAlignment.MiddleRight)
        errorProvider.SetIconAlignment(composer, ErrorIconAlignment.MiddleRight)
        errorProvider.SetIconAlignment(album, ErrorIconAlignment.MiddleRight)
        errorProvider.SetIconAlignment(publisher, ErrorIconAlignment.MiddleRight)
        errorProvider.SetIconAlignment(discCount, ErrorIconAlignment.MiddleRight)
        errorProvider.SetIconAlignment(year, ErrorIconAlignment.MiddleRight)
        errorProvider.SetIconAlignment(genre, ErrorIconAlignment.MiddleRight)
        ' Layout resumes before the handlers are attached, so the setup above does not raise any
        ' of them.
        Me.ResumeLayout()
        AddHandler searchForArtist.Enter, AddressOf searchFor_Enter
        AddHandler searchForArtist.Leave, AddressOf searchFor_Leave
        AddHandler searchForAlbum.Enter, AddressOf searchFor_Enter
        AddHandler searchForAlbum.Leave, AddressOf searchFor_Leave
        AddHandler searchForTrackTitle.Enter, AddressOf searchFor_Enter
        AddHandler searchForTrackTitle.Leave, AddressOf searchFor_Leave
        AddHandler searchForDiscNo.Enter, AddressOf searchFor_Enter
        AddHandler searchForDiscNo.Leave, AddressOf searchFor_Leave
        AddHandler searchForTrackCount.Enter, AddressOf searchFor_Enter
        AddHandler searchForTrackCount.Leave, AddressOf searchFor_Leave
        AddHandler searchButton.Click, AddressOf searchButton_Click
        AddHandler matches.SelectedIndexChanged, AddressOf matches_SelectedIndexChanged
        AddHandler artworkLink.Click, AddressOf artworkLink_Click
        AddHandler artwork.PictureChanging, AddressOf artwork_PictureChanging
        genre.EnableSelectorButton(AddressOf genreSelectorButton_Click)
        AddHandler selectAllCheck.Click, AddressOf selectAllCheck_Click
        AddHandler trackList.DrawItem, AddressOf trackList_DrawItem
        AddHandler trackList.SelectedIndexChanged, AddressOf trackList_SelectedIndexChanged
        AddHandler trackList.ItemCheck, AddressOf trackList_ItemCheck
        AddHandler trackList.DragStarting, AddressOf trackList_DragStarting
        AddHandler trackList.QueryDragOver, AddressOf trackList_QueryDragOver
        AddHandler trackList.DragOver, AddressOf trackList_DragOver
        AddHandler trackList.DragDrop, AddressOf trackList_DragDrop
        AddHandler trackList.QueryEditAllowed, AddressOf trackList_QueryEditAllowed
        AddHandler optionsMenuItem.Click, AddressOf optionsMenuItem_Click
        AddHandler moveUpButton.Paint, AddressOf moveUpButton_Paint
        AddHandler moveUpButton.Click, AddressOf moveUpButton_Click
        AddHandler moveDownButton.Paint, AddressOf moveDownButton_Paint
        AddHandler moveDownButton.Click, AddressOf moveDownButton_Click
        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
    End Sub

    ''' <summary>
    ''' Called once the panel is on screen: focus goes to the artist search box and Escape is routed
    ''' to the close button.
    ''' </summary>
    Public Sub CompleteInitialisation()
        searchForArtist.Focus()
        autoTagger.CancelButton = closeButton
    End Sub

    ''' <summary>
    ''' Stops each worker that is still alive and clears its reference. Passing False leaves the
    ''' release search running; matches_SelectedIndexChanged does this because a selection change
    ''' can be raised from inside the search's own result callback.
    ''' </summary>
    Private Sub Abort(Optional includeSearchThread As Boolean = True)
        If includeSearchThread AndAlso searchThread IsNot Nothing AndAlso searchThread.IsAlive Then
            searchThread.Abort()
            searchThread = Nothing
        End If
        If metadataRetrievalThread IsNot Nothing AndAlso metadataRetrievalThread.IsAlive Then
            metadataRetrievalThread.Abort()
            metadataRetrievalThread = Nothing
        End If
        If artworkRetrievalThread IsNot Nothing AndAlso artworkRetrievalThread.IsAlive Then
            artworkRetrievalThread.Abort()
            artworkRetrievalThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sets up the panel for the files to tag: works out the virtual-file flags, merges tags and
    ''' shared artwork, sets up the library option, fills the search boxes from the first file, and
    ''' searches at once when both artist and album are known.
    ''' </summary>
    Public Sub Load(files As List(Of MediaFile))
        sourceFiles = files
        Dim virtualUrl As Url = Url.Empty
        anyVirtualFiles = False
        isSingleVirtualFile = False
        ' Example: two virtual files from the same cue sheet Url leave isSingleVirtualFile True; a
        ' third virtual file with another Url sets it False, and nothing later sets it back.
        For Each sourceFile As MediaFile In files
            If sourceFile.IsVirtualFile Then
                anyVirtualFiles = True
                If virtualUrl.IsEmpty Then
                    isSingleVirtualFile = True
                    virtualUrl = sourceFile.Url
                ElseIf sourceFile.Url <> virtualUrl Then
                    isSingleVirtualFile = False
                End If
            End If
        Next
        workingFile = files(0).Clone()
        ' The working copy holds tags only; artwork is tracked separately in workingPictures.
        workingFile.Artwork = Nothing
        Dim allInLibrary As Boolean = True
        addToLibrary.Checked = True
        Dim firstPicture As Boolean = True
        Dim joinedTags As New HashSet(Of TagCode)
        For Each sourceFile As MediaFile In files
            workingFile.JoinTags(sourceFile, joinedTags)
            ' Any file without artwork empties the list and clears firstPicture, so no later file
            ' can start a new shared picture.
            If sourceFile.Artwork.Count = 0 Then
                workingPictures.Clear()
                firstPicture = False
            Else
                Dim filePicture As New Picture(sourceFile.Artwork(0), sourceFile.GetPrimaryPictureData())
                If firstPicture Then
                    workingPictures.Add(filePicture)
                    firstPicture = False
                ElseIf workingPictures.Count > 0 AndAlso Not Picture.Equals(workingPictures(0).Data, filePicture.Data) Then
                    workingPictures.Clear()
                End If
            End If
            ' addToLibrary starts ticked. If any file is outside the library, its state comes from
            ' the saved setting instead.
            If Not sourceFile.IsInMusicLibrary Then
                allInLibrary = False
                addToLibrary.Checked = Settings.DialogWindowConfiguration.AutoTag.AddToLibrary
            End If
        Next
        ' The library option can only be changed when at least one file is outside the library.
        addToLibrary.Enabled = Not allInLibrary
        ' The snapshot is taken after every file has been joined, so it holds the merged original
        ' values.
        originalFile = workingFile.Clone()
        Dim leadFile As MediaFile = files(0)
        ' Search terms come from the first file only.
        searchForArtist.Text = leadFile(TagCode.AlbumArtist)
        searchForAlbum.Text = leadFile(TagCode.Album)
        If files.Count = 1 Then
            searchForTrackTitle.Text = leadFile(TagCode.Title)
            searchForDiscNo.Text = ""
            searchForTrackCount.Text = ""
        Else
            searchForDiscNo.Text = ""
            Dim trackCount As Integer
            ' With several files, the track count is filled in only when the first file's
            ' TrackCount tag equals the number of files: 12 files tagged "12" gives "12", while
            ' "13" or a non-number leaves the box as it was.
            If Integer.TryParse(leadFile(TagCode.TrackCount), trackCount) AndAlso files.Count = trackCount Then
                searchForTrackCount.Text = files.Count.ToString()
            End If
        End If
        If searchForArtist.Text.Length > 0 AndAlso searchForAlbum.Text.Length > 0 Then
            StartSearch()
        End If
    End Sub

    ''' <summary>
    ''' Horizontal layout is redone only when the width changes; the track list height follows every
    ''' resize, keeping a 13 px bottom margin.
    ''' </summary>
    Protected Overrides Sub OnLayoutSizeChanged()
        If Me.Width <> lastSize.Width Then
            Dim leftMargin As Integer = trackList.Left
            matches.Width = Me.Width - leftMargin * 2
            Dim buttonLeft As Integer = Me.Width - closeButton.Width - leftMargin
            closeButton.Left = buttonLeft
            searchButton.Left = buttonLeft
            actionButton.Left = buttonLeft
            ' The library check box is left-aligned with the buttons while its right edge stays
            ' within 6 px past the action button; otherwise it is right-aligned to that edge plus
            ' 6 px.
            If buttonLeft + addToLibrary.Width - 6 <= actionButton.Right Then
                addToLibrary.Left = buttonLeft
            Else
                addToLibrary.Left = actionButton.Right - addToLibrary.Width + 6
            End If
            fileMoverToolBar.Left = Me.Width - fileMoverToolBar.Width - Display.DpiScaledPx(10)
            trackList.Width = Me.Width - leftMargin * 2
        End If
        trackList.Height = Me.Height - trackList.Top - 13
    End Sub

    ''' <summary>
    ''' Runs before the context menu's internet picture search. The search uses the edited album
    ''' artist and album, and it is cancelled with an error message when either is blank.
    ''' </summary>
    Private Sub artworkContextMenu_SearchBegin(sender As Object, e As PictureSearchBeginEventArgs)
        Me.Update()
        ' Clearing the current picture makes sure a new search result replaces it, not merges into
        ' it.
        albumPicture = Nothing
        e.ArtistName = albumArtist.Text
        e.AlbumName = album.Text
        If e.ArtistName.Length = 0 OrElse e.AlbumName.Length = 0 Then
            e.Cancel = True
            ConfirmationDialog.ShowError(Localisation.GetTranslation("aTag.msg.Scbdwtaaa", "Search cannot be done without the artist and album"))
            Return
        End If
        artwork.Cursor = Cursors.WaitCursor
        artwork.Text = Localisation.GetTranslation("aTag.msg.sein", "searching internet...")
    End Sub

    ''' <summary>
    ''' Runs after the context menu search. The user picks a primary picture from the result, and
    ''' the displayed image is replaced with the chosen picture's data so that what is shown is what
    ''' gets saved.
    ''' </summary>
    Private Sub artworkContextMenu_SearchComplete(sender As Object, e As PictureSearchCompleteEventArgs)
        Try
            artwork.Cursor = Cursors.Default
            artwork.Text = Localisation.GetTranslation("aTag.msg.dahorctp", "drag artwork here or right click to paste")
            If e.Artwork IsNot Nothing Then
                Dim selectedPicture As Picture = ArtworkHelper.GetPrimaryPictureSaveToInformation(Me, workingFile, e.Artwork, Url.Empty, TriState.UseDefault)
                If selectedPicture IsNot Nothing Then
                    e.Artwork.ImageData = selectedPicture.Data
                    albumPicture = selectedPicture
                    ' The chooser has already set the picture's save properties, so saving must
                    ' not fill them again.
                    albumPicturePropertiesSet = True
                    SetPictureToolTip(selectedPicture)
                    artwork.Load(e.Artwork, True)
                End If
            End If
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Shows size and MIME type, for example "500x500  [image/jpeg]"; Nothing clears the tooltip.
    ''' </summary>
    Private Sub SetPictureToolTip(picture As Picture)
        If picture Is Nothing Then
            artwork.ToolTipText = ""
            Return
        End If
        Dim pictureSize As Size = picture.GetSize()
        artwork.ToolTipText = CStr(pictureSize.Width) & "x" & CStr(pictureSize.Height) & "  [" & picture.MimeType & "]"
    End Sub

    ''' <summary>
    ''' Enter runs a search only while one of the search boxes has focus; leaving a box removes the
    ''' accept button again.
    ''' </summary>
    Private Sub searchFor_Enter(sender As Object, e As EventArgs)
        autoTagger.AcceptButton = searchButton
    End Sub

    Private Sub searchFor_Leave(sender As Object, e As TextChangedEventArgs)
        autoTagger.AcceptButton = Nothing
    End Sub

    Private Sub searchButton_Click(sender As Object, e As EventArgs)
        StartSearch()
    End Sub

    ''' <summary>
    ''' Resets the results and the selected release, stops every worker, and starts a background
    ''' search. The five arguments are artist, album, track title, disc number and track count, in
    ''' the order ExecuteSearch reads them.
    ''' </summary>
    Private Sub StartSearch()
        Me.Cursor = Cursors.WaitCursor
        actionButton.Enabled = False
        closeButton.Text = Localisation.CancelValue
        closeButton.Cursor = Cursors.Default
        message.Text = ""
        Abort(True)
        matches.Clear()
        matches.InvalidateGrid()
        message.Visible = False
        ResetSelectedRelease()
        albumSearchingLabel.Visible = True
        tracksSearchingLabel.Visible = False
        Me.Update()
        searchThread = New Thread(New ParameterizedThreadStart(AddressOf ExecuteSearch))
        searchThread.IsBackground = True
        searchThread.Start(New String() {searchForArtist.Text, searchForAlbum.Text, searchForTrackTitle.Text, searchForDiscNo.Text, searchForTrackCount.Text})
    End Sub

    ''' <summary>
    ''' Clears all state that belongs to a selected release. Both completion flags go False, so the
    ''' action button stays disabled until new metadata and artwork arrive.
    ''' </summary>
    Private Sub ResetSelectedRelease()
        artworkCompleted = False
        imageData = Nothing
        artworkCheck.Checked = False
        albumPicture = Nothing
        artwork.Text = ""
        SetPictureToolTip(Nothing)
        artwork.Clear()
        artworkLink.Enabled = False
        selectAllCheck.Enabled = False
        sourceArtwork = Nothing
        metadataSearchCompleted = False
        albumArtistCheck.Checked = False
        albumArtist.Text = ""
        errorProvider.SetError(albumArtist, "")
        composerCheck.Checked = False
        composer.Text = ""
        errorProvider.SetError(composer, "")
        albumCheck.Checked = False
        album.Text = ""
        errorProvider.SetError(album, "")
        publisherCheck.Checked = False
        publisher.Text = ""
        errorProvider.SetError(publisher, "")
        discNoCheck.Checked = False
        discNo.Text = ""
        discCount.Text = ""
        errorProvider.SetError(discCount, "")
        yearCheck.Checked = False
        year.Text = ""
        errorProvider.SetError(year, "")
        genreCheck.Checked = False
        genre.Text = ""
        errorProvider.SetError(genre, "")
        genre.Selector.Enabled = False
        trackMessage.Visible = False
        trackList.Clear()
        trackList.InvalidateGrid()
    End Sub

    ''' <summary>
    ''' Runs on the search thread. A disc number or track count that is not a number is sent as -1.
    ''' Results are sorted with ReleaseComparer and any error is kept, then the UI is updated in one
    ''' Invoke call.
    ''' </summary>
    Private Sub ExecuteSearch(parameters As Object)
        Try
            Dim args As String() = DirectCast(parameters, String())
            Dim e As Exception = Nothing
            Dim releases As List(Of RequestResponse) = Nothing
            Try
                Dim discNo As Integer
                If Not Integer.TryParse(args(3), discNo) Then discNo = -1
                Dim trackCount As Integer
                If Not Integer.TryParse(args(4), trackCount) Then trackCount = -1
                releases = WebServices.MetadataQuery.QueryMatchingReleases(args(0), args(1), args(2), discNo, trackCount)
                releases.Sort(New ReleaseComparer)
            Catch ex As Exception
                e = ex
            End Try
            ' Errors from Invoke or from the UI update itself are only logged, because nothing on
            ' this thread can show them.
            MusicBeeApplication.Invoke(
                Sub()
                    albumSearchingLabel.Visible = False
                    Cursor = Cursors.Default
                    If e IsNot Nothing Then
                        message.Visible = True
                        ' Timeouts and other web errors get their own short messages; other
                        ' exceptions are also reported through ErrorHandler.
                        If TypeOf e Is System.Net.WebException Then
                            If DirectCast(e, System.Net.WebException).Status = System.Net.WebExceptionStatus.Timeout Then
                                message.Text = Localisation.GetTranslation("aTag.msg.Wsto", "Web service timed out")
                            Else
                                message.Text = Localisation.GetTranslation("aTag.msg.Wsrae", "Web service returned an error")
                            End If
                        Else
                            message.Text = Localisation.GetTranslation("aTag.msg.Fwue", "Failed with unexpected error")
                            ErrorHandler.ReportError(e, Nothing)
                        End If
                    Else
                        message.Text = ""
                        For Each result As RequestResponse In releases
                            ' Row values follow the matches columns: FileKind fills "type",
                            ' OtherTags fills "country". The album cell adds a disc suffix only
                            ' when both DiscCount and DiscNo are non-empty, and a bracketed
                            ' FileFormat when one is present. For example, album X on disc 1 with
                            ' format CD shows "X (Disc 1)  [CD]".
                            matches.AddItem(New ListViewItemData(
                                            {result.Tags(TagCode.FileKind),
                                             result.Tags(TagCode.OtherTags),
                                             result.Tags(TagCode.Year),
                                             result.Tags(TagCode.Album) + If(result.Tags(TagCode.DiscCount).Length = 0 OrElse result.Tags(TagCode.DiscNo).Length = 0, "", " (Disc " + result.Tags(TagCode.DiscNo) + ")") + If(result.Tags(TagCode.FileFormat).Length = 0, "", "  [" + result.Tags(TagCode.FileFormat) + "]"),
                                             result.Tags(TagCode.AlbumArtist),
                                             If(result.Tags(TagCode.Publisher).Length = 0, "", result.Tags(TagCode.Publisher)),
                                             MetadataProvider.ToString(result.Host)}, result))
                        Next
                        If releases.Count = 0 Then
                            message.Text = Localisation.GetTranslation("aTag.msg.Nomafo", "No matches found")
                            message.Visible = True
                        Else
                            ' Selecting the first match raises matches_SelectedIndexChanged, which
                            ' starts the metadata lookup straight away.
                            matches.SelectedIndex = 0
                        End If
                    End If
                    matches.InvalidateGrid()
                End Sub)
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the chosen release: resets the release state, starts the metadata thread, and either
    ''' shows the files' existing artwork at once or starts an artwork lookup.
    ''' </summary>
    Private Sub matches_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' The search thread is left alone; this handler can run inside its result callback.
        Abort(False)
        Me.Cursor = Cursors.WaitCursor
        actionButton.Enabled = False
        ResetSelectedRelease()
        artwork.Text = Localisation.GetTranslation("aTag.msg.searching...", "searching...")
        SetPictureToolTip(Nothing)
        artwork.Clear()
        trackMessage.Visible = False
        tracksSearchingLabel.Visible = True
        Me.Update()
        Dim release As RequestResponse = DirectCast(matches.SelectedItem.Tag, RequestResponse)
        metadataRetrievalThread = New Thread(New ParameterizedThreadStart(AddressOf ExecuteRetrieveMetadata))
        metadataRetrievalThread.IsBackground = True
        metadataRetrievalThread.Start(release)
        Dim currentPicture As Picture = If(workingPictures.Count = 0, Nothing, workingPictures(0))
        ' The web artwork lookup is skipped when all files already share a picture with data, or
        ' when artwork is not among the fields to write. The local result is shown directly and
        ' artworkCheck is unticked, so existing artwork is not rewritten unless the user asks for
        ' it.
        If (currentPicture IsNot Nothing AndAlso currentPicture.Data.HasValue) OrElse Not Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Artwork) Then
            artworkCompleted = True
            Dim pictureData As BufferedData
            If currentPicture Is Nothing Then
                albumPicture = Nothing
                pictureData = Nothing
            Else
                pictureData = currentPicture.Data
                albumPicture = currentPicture.Clone()
                albumPicturePropertiesSet = True
            End If
            ShowArtwork(New ArtworkInformation(WebHost.Local, release.Tags(TagCode.AlbumArtist), release.Tags(TagCode.Album), "", pictureData, New List(Of WebHost)()), Nothing)
            artworkCheck.Checked = False
            Return
        End If
        artworkRetrievalThread = New Thread(New ParameterizedThreadStart(AddressOf ExecuteRetrieveArtwork))
        artworkRetrievalThread.IsBackground = True
        ' The release's album artist and album tags are the lookup keys used by
        ' ExecuteRetrieveArtwork.
        artworkRetrievalThread.Start(matches.SelectedItem.Tag)
    End Sub

    ''' <summary>
    ''' Opens the picture chooser on the latest lookup result. The edited album artist and album are
    ''' copied into workingFile first so the chooser sees the current values; a chosen picture also
    ''' ticks artworkCheck.
    ''' </summary>
    Private Sub artworkLink_Click(sender As Object, e As EventArgs)
        workingFile(TagCode.AlbumArtist) = albumArtist.Text
        workingFile(TagCode.Album) = album.Text
        Dim selectedPicture As Picture = ArtworkHelper.GetPrimaryPictureSaveToInformation(Me, workingFile, sourceArtwork, Url.Empty, TriState.True)
        If selectedPicture IsNot Nothing Then
            artworkCheck.Checked = True
            albumPicture = selectedPicture
            albumPicturePropertiesSet = True
            SetPictureToolTip(selectedPicture)
            artwork.Load(selectedPicture)
        End If
    End Sub

    ''' <summary>
    ''' Runs when the user supplies artwork by hand. A pending lookup is stopped so it cannot
    ''' overwrite the user's choice, and artwork counts as complete.
    ''' </summary>
    Private Sub artwork_PictureChanging(sender As Object, e As PictureChangingEventArgs)
        If artworkRetrievalThread IsNot Nothing AndAlso artworkRetrievalThread.IsAlive Then
            artworkRetrievalThread.Abort()
            artworkRetrievalThread = Nothing
        End If
        artworkCheck.Checked = True
        artworkCompleted = True
        ' With no picture yet, a new front cover is made whose save properties are still unset. An
        ' existing picture keeps its properties and takes only the new data.
        If albumPicture Is Nothing Then
            albumPicturePropertiesSet = False
            albumPicture = New Picture(PictureCategory.FrontCover, If(e.SourceArtwork IsNot Nothing, e.SourceArtwork.ImageData, Nothing))
        End If
        albumPicture.Data = If(e.SourceArtwork IsNot Nothing, e.SourceArtwork.ImageData, Nothing)
    End Sub

    ''' <summary>
    ''' Lists the suggested genres in a selector opened 150 px above the mouse. The choice arrives
    ''' through selector_ItemSelected.
    ''' </summary>
    Private Sub genreSelectorButton_Click(sender As Object, e As EventArgs)
        If genres Is Nothing OrElse genres.Length = 0 Then
            ConfirmationDialog.ShowInformation("No genres have been suggested")
            Return
        End If
        Using selector As New ListSelector(New Point(MousePosition.X, MousePosition.Y - 150))
            selector.Load(Localisation.GetTranslation("aTag.msg.SuGe", "Suggested Genres"), Localisation.GetTranslation("aTag.msg.sootfg", "select one of the following genres:"), False, genres, -1, False, 0)
            AddHandler selector.ItemSelected, AddressOf selector_ItemSelected
            selector.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' A picked genre ticks the genre field and refreshes its original-value hint.
    ''' </summary>
    Private Sub selector_ItemSelected(sender As Object, item As Object)
        genreCheck.Checked = True
        genre.Text = item.ToString()
        DisplayOriginalValue(genre, TagCode.Genre)
    End Sub

    ''' <summary>
    ''' Runs on the metadata thread. It fetches the release's tracks and album details, fills the
    ''' genre suggestions, sorts the tracks, then does all UI work in one Invoke call, including
    ''' pairing files with tracks.
    ''' </summary>
    Private Sub ExecuteRetrieveMetadata(parameters As Object)
        Try
            Dim release As RequestResponse = DirectCast(parameters, RequestResponse)
            Dim retrievalError As Exception = Nothing
            Dim albumInfo As AlbumInformation = Nothing
            Try
                albumInfo = MetadataQuery.GetReleaseInformation(release)
                ' When the release has no genre, a separate genre query supplies suggestions and
                ' its first one. A failure there is ignored, so a missing genre does not fail the
                ' whole lookup.
                If String.IsNullOrEmpty(albumInfo.Genre) Then
                    Try
                        genres = MetadataQuery.GetGenres(release.Tags(TagCode.AlbumArtist), release.Tags(TagCode.Album), "")
                        If genres IsNot Nothing AndAlso genres.Length > 0 Then
                            albumInfo.Genre = genres(0)
                        End If
                    Catch
                    End Try
                ElseIf String.IsNullOrEmpty(albumInfo.GenreSplits) Then
                    genres = Nothing
                Else
                    ' Otherwise the suggestions are the release's own genre list, stored separated
                    ' by null characters.
                    genres = albumInfo.GenreSplits.Split(ChrW(0))
                End If
                ' The tracks are sorted here, and every row index, trackLabels entry and files
                ' slot below follows this order.
                albumInfo.Tracks.Sort(New MusicBrainzWebApi.AlbumTrackComparer())
            Catch ex As Exception
                retrievalError = ex
            End Try
            MusicBeeApplication.Invoke(
                Sub()
                    metadataSearchCompleted = True
                    tracksSearchingLabel.Visible = False
                    ' On failure the message is shown and the action button stays disabled, but
                    ' metadataSearchCompleted is still set.
                    If retrievalError IsNot Nothing Then
                        If TypeOf retrievalError Is System.Net.WebException Then
                            If DirectCast(retrievalError, System.Net.WebException).Status = System.Net.WebExceptionStatus.Timeout Then
                                trackMessage.Text = Localisation.GetTranslation("aTag.msg.Wsto", "Web service timed out")
                            Else
                                trackMessage.Text = String.Format(Localisation.GetTranslation("aTag.msg.Wsre", "Web service returned error: {0}"), DirectCast(retrievalError, System.Net.WebException).Status.ToString())
                            End If
                        Else
                            trackMessage.Text = Localisation.GetTranslation("aTag.msg.Fwue", "Failed with unexpected error") & ": " & retrievalError.Message
                        End If
                        trackMessage.Visible = True
                        actionButton.Enabled = False
                        Cursor = Cursors.Default
                        Return
                    End If
                    ' Publisher and year come from the selected search result, while the other
                    ' fields come from the release details.
                    Dim selectedRelease As RequestResponse = DirectCast(matches.SelectedItem.Tag, RequestResponse)
                    ' Album artist is filled here, but whether its check box is ticked is decided
                    ' later, during the track loop.
                    albumArtist.Text = albumInfo.Artist
                    DisplayOriginalValue(albumArtist, TagCode.AlbumArtist)
                    composerCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Composer)
                    composer.Text = albumInfo.Composer
                    DisplayOriginalValue(composer, TagCode.Composer)
                    albumCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Album)
                    album.Text = albumInfo.Name
                    DisplayOriginalValue(album, TagCode.Album)
                    publisherCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Publisher)
                    publisher.Text = selectedRelease.Tags(TagCode.Publisher)
                    DisplayOriginalValue(publisher, TagCode.Publisher)
                    discNoCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.DiscNo)
                    ' Groups the sorted tracks into discs: each change of disc label closes a
                    ' group. For example, labels 1,1,2,2,2 give discLabels {1,2}, trackCounts
                    ' {2,3}, discBreaks 1 and five trackLabels.
                    Dim discBreaks As Integer = 0
                    discLabels.Clear()
                    trackLabels.Clear()
                    trackCounts.Clear()
                    Dim track As AlbumTrack = albumInfo.Tracks(0)
                    trackLabels.Add(track(TagCode.TrackNo))
                    Dim discLabel As String = track(TagCode.DiscNo)
                    multiDiscSupported = discLabel.Length > 0
                    Dim trackCount As Integer = 1
                    For trackIndex As Integer = 1 To albumInfo.Tracks.Count - 1
                        track = albumInfo.Tracks(trackIndex)
                        If track(TagCode.DiscNo) <> discLabel Then
                            discLabels.Add(discLabel)
                            trackCounts.Add(trackCount)
                            trackCount = 0
                            discBreaks += 1
                            discLabel = track(TagCode.DiscNo)
                        End If
                        trackLabels.Add(track(TagCode.TrackNo))
                        trackCount += 1
                    Next
                    discLabels.Add(discLabel)
                    trackCounts.Add(trackCount)
                    ' A single disc number goes in the box only when the tracks carry no disc
                    ' labels and the release gives a non-zero number.
                    If multiDiscSupported OrElse albumInfo.DiscNo = 0 Then
                        discNo.Text = ""
                    Else
                        discNo.Text = albumInfo.DiscNo.ToString()
                    End If
                    ' With no total from the release, the count comes from the grouping: one break
                    ' gives "2", and no break leaves the box blank.
                    If albumInfo.TotalDiscs = 0 Then
                        If discBreaks = 0 Then
                            discCount.Text = ""
                        Else
                            discCount.Text = (discBreaks + 1).ToString()
                        End If
                    Else
                        discCount.Text = albumInfo.TotalDiscs.ToString()
                    End If
                    DisplayOriginalValue(discCount, TagCode.DiscCount)
                    yearCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Year)
                    year.Text = selectedRelease.Tags(TagCode.Year)
                    DisplayOriginalValue(year, TagCode.Year)
                    genreCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Genre)
                    genre.Text = albumInfo.Genre
                    ' The selector is offered only with more than one suggestion. If the settings
                    ' ask for several genres, up to that many suggestions are combined into the
                    ' box.
                    genre.Selector.Enabled = genres IsNot Nothing AndAlso genres.Length > 1
                    If genre.Selector.Enabled AndAlso Settings.TaggingSettings.AutoTag.MultiGenreCount > 1 Then
                        genre.Text = StringHelper.GetCombinedValue(genres, True, Settings.TaggingSettings.AutoTag.MultiGenreCount)
                    End If
                    DisplayOriginalValue(genre, TagCode.Genres)
                    selectAllCheck.Enabled = True
                    Try
                        ' The array has as many slots as the larger of file count and track count.
                        ' For example, 10 files and 12 tracks give 12 slots, while 14 files and 12
                        ' tracks give 14, and the last two rows have no track.
                        If sourceFiles.Count >= albumInfo.Tracks.Count Then
                            files = New MediaFile(sourceFiles.Count - 1) {}
                        Else
                            files = New MediaFile(albumInfo.Tracks.Count - 1) {}
                        End If
                        ' Each unpaired file is tried against the still-unpaired tracks in order.
                        ' The first track whose title is similar, or where either title starts
                        ' with the other ignoring case, takes the file. A paired file is removed
                        ' from the list, so fileIndex advances only on a miss.
                        Dim unmatchedFiles As New List(Of MediaFile)(sourceFiles)
                        Dim unmatchedTracks As New List(Of Integer)
                        For trackIndex As Integer = 0 To albumInfo.Tracks.Count - 1
                            unmatchedTracks.Add(trackIndex)
                        Next
                        Dim fileCount As Integer = unmatchedFiles.Count
                        Dim fileIndex As Integer = 0
                        While fileIndex < fileCount
                            ' With a single file and a title typed into the search box, the typed
                            ' title is used in place of the file's own title.
                            Dim title As String = If(sourceFiles.Count = 1 AndAlso searchForTrackTitle.Text.Length > 0, searchForTrackTitle.Text, unmatchedFiles(fileIndex)(TagCode.Title))
                            Dim matchIndex As Integer = -1
                            If title.Length > 0 Then
                                For Each candidateIndex As Integer In unmatchedTracks
                                    track = albumInfo.Tracks(candidateIndex)
                                    If StringHelper.IsSimilar(track.Title, title) Then
                                        matchIndex = candidateIndex
                                        Exit For
                                    End If
                                    If title.StartsWith(track.Title, StringComparison.OrdinalIgnoreCase) OrElse track.Title.StartsWith(title, StringComparison.OrdinalIgnoreCase) Then
                                        matchIndex = candidateIndex
                                        Exit For
                                    End If
                                Next
                            End If
                            If matchIndex = -1 Then
                                fileIndex += 1
                            Else
                                files(matchIndex) = unmatchedFiles(fileIndex)
                                unmatchedFiles.RemoveAt(fileIndex)
                                unmatchedTracks.Remove(matchIndex)
                                fileCount -= 1
                            End If
                        End While
                        ' Files left unpaired fill the empty slots from the start; for example,
                        ' [A, -, C, -] with leftovers X and Y becomes [A, X, C, Y]. There are
                        ' always enough empty slots, because the array is at least as long as the
                        ' file list.
                        Dim slot As Integer = 0
                        For remainingIndex As Integer = 0 To unmatchedFiles.Count - 1
                            While files(slot) IsNot Nothing
                                slot += 1
                            End While
                            files(slot) = unmatchedFiles(remainingIndex)
                        Next
                        ' Album artist starts ticked only for a single virtual file set. It is
                        ' ticked when any track's displayed artist differs from the album artist,
                        ' ignoring case, provided that field is in the field list.
                        albumArtistCheck.Checked = isSingleVirtualFile AndAlso Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.AlbumArtist)
                        For index As Integer = 0 To files.Length - 1
                            Dim itemData As ListViewItemData
                            Dim isChecked As Boolean
                            Dim fileTitle, fileName, fileDuration As String
                            ' Rows without a file show "-" and start unchecked;
                            ' trackList_ItemCheck also stops them from being checked later.
                            If files(index) Is Nothing Then
                                isChecked = False
                                fileTitle = "-"
                                fileName = "-"
                                fileDuration = "-"
                            Else
                                isChecked = True
                                fileTitle = files(index)(TagCode.Title)
                                fileName = files(index).Url.Filename
                                fileDuration = files(index).DurationAdjusted.ToString()
                            End If
                            ' Rows past the release's last track hold only a file, with "-" in
                            ' every track column, and start unchecked.
                            If index >= albumInfo.Tracks.Count Then
                                isChecked = False
                                itemData = New ListViewItemData(New String() {Nothing, "-", "-", "-", "-", fileTitle, fileDuration, fileName})
                            Else
                                track = albumInfo.Tracks(index)
                                ' A track with zero duration shows "-   " in the time column.
                                itemData = New ListViewItemData(New String() {Nothing, track(TagCode.DiscAndTrackNo), track.DisplayArtist, track.Title, If(track.Duration.MilliSeconds = 0, "-   ", track.Duration.ToString()), fileTitle, fileDuration, fileName}, track, isChecked)
                                If String.Compare(itemData.Values(2), albumArtist.Text, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                    albumArtistCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.AlbumArtist)
                                End If
                            End If
                            trackList.AddItem(itemData)
                        Next
                        trackList.SelectedIndex = -1
                    Finally
                        trackList.InvalidateGrid()
                        actionButton.Enabled = artworkCompleted
                        Cursor = Cursors.Default
                    End Try
                End Sub)
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the error icon as a hint that compares a proposed value with the files' merged
    ''' original. Equal text (compared with the current culture) clears the icon; otherwise the hint
    ''' says the original was blank, mixed (stored as a null character), or shows its value.
    ''' </summary>
    Private Sub DisplayOriginalValue(fieldControl As System.Windows.Forms.Control, field As TagCode)
        If String.Compare(fieldControl.Text, originalFile(field), StringComparison.CurrentCulture) = 0 Then
            errorProvider.SetError(fieldControl, "")
            Return
        End If
        If originalFile(field).Length = 0 Then
            errorProvider.SetError(fieldControl, Localisation.GetTranslation("aTag.help.tfibftsf", "this field is blank for the selected files"))
            Return
        End If
        If originalFile(field) = vbNullChar Then
            errorProvider.SetError(fieldControl, Localisation.GetTranslation("aTag.help.tsfhvvftf", "the selected files have various values for this field"))
            Return
        End If
        ' Each ampersand is doubled, the usual escape for text that treats & as a prefix
        ' character.
        errorProvider.SetError(fieldControl, String.Format(Localisation.GetTranslation("aTag.help.ovi", "original value is '{0}'"), originalFile(field).Replace("&", "&&")))
    End Sub

    ''' <summary>
    ''' Runs on the artwork thread. The release's album artist and album drive the lookup, and the
    ''' result or error is handed to ShowArtwork on the UI thread.
    ''' </summary>
    Private Sub ExecuteRetrieveArtwork(parameters As Object)
        Try
            Dim release As RequestResponse = DirectCast(parameters, RequestResponse)
            Dim artworkInfo As ArtworkInformation = Nothing
            Dim retrievalError As Exception = Nothing
            Try
                artworkInfo = ArtworkQuery.GetArtwork(release.Tags(TagCode.AlbumArtist), release.Tags(TagCode.Album), "", True, Nothing, Nothing)
            Catch ex As Exception
                retrievalError = ex
            End Try
            MusicBeeApplication.Invoke(New ShowArtworkDelegate(AddressOf ShowArtwork), New Object() {artworkInfo, retrievalError})
        Catch ex As Exception
            ErrorHandler.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both a web artwork result and a local one. It marks artwork complete and enables the
    ''' action button only if metadata has already arrived.
    ''' </summary>
    Private Sub ShowArtwork(sourceArtwork As ArtworkInformation, ex As Exception)
        artworkCompleted = True
        actionButton.Enabled = metadataSearchCompleted
        ' On error any previous result is dropped, so the chooser link is disabled.
        If ex IsNot Nothing Then
            imageData = Nothing
            artwork.Text = Localisation.GetTranslation("aTag.msg.wefa", "web-service failed")
            artwork.Clear()
            artworkCheck.Checked = False
            Me.sourceArtwork = Nothing
        Else
            artwork.Text = Localisation.GetTranslation("aTag.msg.nopi", "no picture")
            ' Without a result, the box shows "no picture" and artwork is unticked; with one, its
            ' image is shown and artwork is ticked for saving.
            If sourceArtwork Is Nothing Then
                imageData = Nothing
                SetPictureToolTip(Nothing)
                artwork.Clear()
                artworkCheck.Checked = False
            Else
                imageData = sourceArtwork.ImageData
                artwork.Load(sourceArtwork.ImageData)
                SetPictureToolTip(artwork.Picture)
                artworkCheck.Checked = True
            End If
            Me.sourceArtwork = sourceArtwork
        End If
        artworkLink.Enabled = Me.sourceArtwork IsNot Nothing
    End Sub

    ''' <summary>
    ''' Draws each track row by hand: check box in column 0, text in columns 1 to 7. On unselected
    ''' rows the file title and time are dimmed when they match the release title and time (ignoring
    ''' case) and use the modified colour when they differ; the filename is always dimmed.
    ''' </summary>
    Private Sub trackList_DrawItem(sender As Object, e As ListViewDrawItemEventArgs)
        Dim background As ColorElement = e.Colors
        background.FillRectangle(e.Graphics, e.Bounds)
        Dim item As Controls.ListView.ListViewItem = trackList(e.ItemIndex)
        trackList.DrawCheckBox(e.Graphics, item(0).Bounds, e.ItemIndex)
        Dim dimmedColor As Color = ColorElement.GetMidColor(Settings.CurrentTheme.Colors.Controls.InputControl.Disabled.ForeColor, Settings.CurrentTheme.Colors.Controls.InputControl.Default.ForeColor, 0.8)
        For column As Integer = 1 To 7
            Dim textColors As ColorElement = e.Colors
            If e.ItemIndex <> trackList.SelectedIndex Then
                Select Case column
                    Case 5
                        If String.Compare(item(5).Text, item(3).Text, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            textColors.ForeColor = dimmedColor
                        Else
                            textColors.ForeColor = Settings.CurrentTheme.Colors.Controls.InputControl.Modified.ForeColor
                        End If
                    Case 6
                        If String.Compare(item(6).Text, item(4).Text, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            textColors.ForeColor = dimmedColor
                        Else
                            textColors.ForeColor = Settings.CurrentTheme.Colors.Controls.InputControl.Modified.ForeColor
                        End If
                    Case 7
                        textColors.ForeColor = dimmedColor
                End Select
            End If
            textColors.DrawText(e.Graphics, item(column).Text, Fonts.Default, item(column).Bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight, TextTrimStyle.EndEllipsis, 1.0)
        Next
    End Sub

    ''' <summary>
    ''' Up is disabled on the first row and Down on the last; any other index enables both.
    ''' </summary>
    Private Sub trackList_SelectedIndexChanged(sender As Object, e As EventArgs)
        If trackList.SelectedIndex = 0 Then
            moveUpButton.Enabled = False
            moveDownButton.Enabled = trackList.ItemCount > 1
            Return
        End If
        If trackList.SelectedIndex = trackList.ItemCount - 1 Then
            moveUpButton.Enabled = True
            moveDownButton.Enabled = False
            Return
        End If
        moveUpButton.Enabled = True
        moveDownButton.Enabled = True
    End Sub

    ''' <summary>
    ''' Rows with no paired file cannot be checked.
    ''' </summary>
    Private Sub trackList_ItemCheck(sender As Object, e As System.Windows.Forms.ItemCheckEventArgs)
        If files(e.Index) Is Nothing Then
            e.NewValue = CheckState.Unchecked
        End If
    End Sub

    ''' <summary>
    ''' A drag carries the dragged row's index as plain text; DragOver and DragDrop read it back.
    ''' </summary>
    Private Sub trackList_DragStarting(sender As Object, e As DragStartingEventArgs)
        If trackList.SelectedIndex <> -1 Then
            e.DragObject = New System.Windows.Forms.DataObject(DataFormats.Text, trackList.SelectedIndex.ToString())
        End If
    End Sub

    Private Sub trackList_QueryDragOver(sender As Object, e As ListViewQueryDragOverEventArgs)
        e.Underline = True
    End Sub

    ''' <summary>
    ''' Drops are allowed only for text that parses as a row index and only inside the list. A
    ''' pointer below the last row targets the last row, and a pointer near the top of a row (within
    ''' half the default font height plus one pixel) targets the row above.
    ''' </summary>
    Private Sub trackList_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs)
        Dim sourceIndex As Integer
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), sourceIndex) Then
            Dim hitInfo As ListViewHitInfo = trackList.GetHitInformation(e)
            If hitInfo.Region = ListViewHitInfo.Regions.OutOfBounds Then
                e.Effect = DragDropEffects.None
            Else
                e.Effect = DragDropEffects.Move
                If hitInfo.Region = ListViewHitInfo.Regions.Grid Then
                    If hitInfo.ItemIndex = -1 Then
                        hitInfo.ItemIndex = trackList.ItemCount - 1
                    ElseIf hitInfo.SubItemMousePosition.Y < 1 + Display.DefaultFontHeight \ 2 Then
                        hitInfo.ItemIndex -= 1
                    End If
                End If
            End If
        End If
        If e.Effect <> DragDropEffects.None Then
            MyBase.OnDragOver(e)
        End If
    End Sub

    ''' <summary>
    ''' Moves a file by adjacent swaps, so the file columns shift while the track columns stay put.
    ''' For example, source 1 and target 4 swap (1,2), (2,3), (3,4): the file lands on row 4 and
    ''' rows 2 to 4 move up one.
    ''' </summary>
    Private Sub trackList_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)
        Dim sourceIndex As Integer
        If e.Data.GetDataPresent(DataFormats.Text) AndAlso Integer.TryParse(e.Data.GetData(DataFormats.Text).ToString(), sourceIndex) Then
            Dim targetIndex As Integer = trackList.GetHitInformation(e).ItemIndex
            If sourceIndex < targetIndex Then
                For index As Integer = sourceIndex To targetIndex - 1
                    SwapFiles(index, index + 1)
                Next
            ElseIf targetIndex <> -1 Then
                For index As Integer = sourceIndex To targetIndex + 1 Step -1
                    SwapFiles(index, index - 1)
                Next
            End If
            trackList.SelectedIndex = targetIndex
            trackList.InvalidateGrid()
        End If
        trackList.Focus()
    End Sub

    ''' <summary>
    ''' Only the artist and title cells (columns 2 and 3) can be edited; saving reads them as the
    ''' new artist and title.
    ''' </summary>
    Private Sub trackList_QueryEditAllowed(sender As Object, e As CancelListViewSubItemEventArgs)
        e.Cancel = e.ColumnIndex <> 2 AndAlso e.ColumnIndex <> 3
    End Sub

    ''' <summary>
    ''' Sets every row to the state of the select-all box, then redraws.
    ''' </summary>
    Private Sub selectAllCheck_Click(sender As Object, e As EventArgs)
        For index As Integer = 0 To trackList.ItemCount - 1
            trackList.ItemChecked(index) = selectAllCheck.Checked
        Next
        trackList.InvalidateGrid()
    End Sub

    ''' <summary>
    ''' After the field dialog is accepted, the album check boxes are reapplied from the new field
    ''' list. Artwork and album artist are only switched off, never on, and removing Title unchecks
    ''' every track row.
    ''' </summary>
    Private Sub optionsMenuItem_Click(sender As Object, e As EventArgs)
        Using dialog As New AutoTagFieldsDialog(New Point(autoTagger.Left + 10, autoTagger.Top + 30))
            dialog.Load(Settings.DialogWindowConfiguration.AutoTag.AlbumFields, False)
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                If Not Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Artwork) Then
                    artworkCheck.Checked = False
                End If
                If Not Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.AlbumArtist) Then
                    albumArtistCheck.Checked = False
                End If
                albumCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Album)
                composerCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Composer)
                publisherCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Publisher)
                discNoCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.DiscNo)
                yearCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Year)
                genreCheck.Checked = Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Genre)
                If Not Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Title) Then
                    For index As Integer = 0 To trackList.ItemCount - 1
                        trackList.ItemChecked(index) = False
                    Next
                End If
            End If
        End Using
    End Sub

    Private Sub moveUpButton_Paint(sender As Object, e As PaintEventArgs)
        e.Graphics.DrawImage(If(Not moveUpButton.Selected, ImageGallery.MoveUp, ImageGallery.MoveUpHighlight), New Point(4, 3))
    End Sub

    ''' <summary>
    ''' Moving a row up swaps it with the row above, keeps it selected, and redraws.
    ''' </summary>
    Private Sub moveUpButton_Click(sender As Object, e As EventArgs)
        Dim selectedIndex As Integer = trackList.SelectedIndex
        If selectedIndex > 0 Then
            SwapFiles(selectedIndex - 1, selectedIndex)
            trackList.SelectedIndex = selectedIndex - 1
            trackList.InvalidateGrid()
            trackList.Focus()
        End If
    End Sub

    Private Sub moveDownButton_Paint(sender As Object, e As PaintEventArgs)
        e.Graphics.DrawImage(If(Not moveDownButton.Selected, ImageGallery.MoveDown, ImageGallery.MoveDownHighlight), New Point(4, 3))
    End Sub

    ''' <summary>
    ''' Moving a row down swaps it with the row below; nothing happens on the last row or when no
    ''' row is selected.
    ''' </summary>
    Private Sub moveDownButton_Click(sender As Object, e As EventArgs)
        Dim selectedIndex As Integer = trackList.SelectedIndex
        If selectedIndex >= 0 AndAlso selectedIndex < trackList.ItemCount - 1 Then
            SwapFiles(selectedIndex + 1, selectedIndex)
            trackList.SelectedIndex = selectedIndex + 1
            trackList.InvalidateGrid()
            trackList.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Swaps the file slots, the check states, and the file-side cells (columns 5 to 7) of two
    ''' rows. The track-side cells stay, so this re-pairs files with tracks while keeping files(i)
    ''' aligned with row i.
    ''' </summary>
    Private Sub SwapFiles(index1 As Integer, index2 As Integer)
        Dim swappedFile As MediaFile = files(index1)
        files(index1) = files(index2)
        files(index2) = swappedFile
        Dim isChecked As Boolean = trackList(index1).Checked
        trackList.ItemChecked(index1) = trackList(index2).Checked
        trackList.ItemChecked(index2) = isChecked
        For column As Integer = 5 To 7
            Dim swappedText As String = trackList(index1)(column).Text
            trackList(index1)(column).Text = trackList(index2)(column).Text
            trackList(index2)(column).Text = swappedText
        Next
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
        OnPanelClosing(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Writes the result: each checked row with a file is cloned and given album and per-track
    ''' tags. Moves to the library and renames are committed, the files are saved as one batch with
    ''' any chosen artwork, listeners are notified, and the panel closes with OK.
    ''' </summary>
    Private Sub actionButton_Click(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        Try
            ' The library choice is saved as the new default only when the user could change it.
            If addToLibrary.Enabled Then
                Settings.DialogWindowConfiguration.AutoTag.AddToLibrary = addToLibrary.Checked
            End If
            Me.Enabled = False
            Me.Update()
            Dim updatedFiles As New List(Of MediaFile)
            Dim discIndex As Integer = 0
            Dim trackIndex As Integer = 0
            ' Tracks which disc each row belongs to. With trackCounts {2,3}, rows 0 and 1 are disc
            ' 0 and row 2 moves to disc 1 track 1. Rows past the last disc stay on it.
            For index As Integer = 0 To trackList.ItemCount - 1
                Dim item As Controls.ListView.ListViewItem = trackList(index)
                trackIndex += 1
                If trackIndex > trackCounts(discIndex) AndAlso discIndex < trackCounts.Count - 1 Then
                    discIndex += 1
                    trackIndex = 1
                End If
                ' Unchecked rows and rows whose file-title cell shows "-" are skipped.
                If item.Checked AndAlso item(5).Text <> "-" Then
                    Dim updatedFile As MediaFile = files(item.Index)
                    If updatedFile IsNot Nothing Then
                        ' Changes go to a clone; the loaded files stay untouched until the save.
                        updatedFile = updatedFile.Clone()
                        AssignAlbumTags(updatedFile)
                        ' A non-empty disc label for the row's disc replaces the disc number
                        ' AssignAlbumTags wrote from the box.
                        If discLabels(discIndex).Length > 0 Then
                            updatedFile(TagCode.DiscNo) = If(discIndex >= discLabels.Count, "", discLabels(discIndex))
                        End If
                        ' Virtual files keep their own track number and count. Other files take
                        ' the row's track label and their disc's track count.
                        If Not updatedFile.IsVirtualFile Then
                            updatedFile(TagCode.TrackNo) = If(index >= trackLabels.Count, "", trackLabels(index))
                            updatedFile(TagCode.TrackCount) = If(discIndex >= trackCounts.Count, "", trackCounts(discIndex).ToString())
                        End If
                        ' A non-empty artist cell is written only when artist is among the fields.
                        ' A track with several artists also gets the list joined by null
                        ' characters; otherwise the extra artist list is cleared.
                        If item(2).Text.Length > 0 AndAlso Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Artist) Then
                            updatedFile(TagCode.Artist) = item(2).Text
                            Dim track As AlbumTrack = DirectCast(item.Tag, AlbumTrack)
                            If track Is Nothing OrElse track.Artists Is Nothing OrElse track.Artists.Length <= 1 Then
                                updatedFile(TagCode.ArtistPeople) = ""
                            Else
                                updatedFile(TagCode.ArtistPeople) = StringHelper.GetCombinedValue(track.Artists, ChrW(0))
                            End If
                        End If
                        If Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.Title) Then
                            updatedFile(TagCode.Title) = item(3).Text
                        End If
                        updatedFiles.Add(updatedFile)
                    End If
                End If
            Next
            ' The list from FileHelper.GetConsolidatedFiles, not updatedFiles, is what gets saved
            ' below.
            Dim consolidatedFiles As List(Of MediaFile) = FileHelper.GetConsolidatedFiles(updatedFiles)
            Dim saveInformation As New List(Of FileSaveInformation)
            ' Every save below shares this batch id, labelled with the localized menu text.
            Dim batchId As Integer = TagUndoManager.GetNextBatchId(Localisation.GetTranslation("Main.menu.AubyAl", "Auto-Tag by Album"))
            Dim movedToLibrary As Boolean = False
            Dim renamedFiles As New List(Of KeyValuePair(Of Url, Url))
            Try
                For Each consolidatedFile As MediaFile In consolidatedFiles
                    ' Virtual files get the album tags again at this stage; the cue sheet is
                    ' updated only when all virtual files came from one Url.
                    If consolidatedFile.IsVirtualFile Then
                        AssignAlbumTags(consolidatedFile)
                        If isSingleVirtualFile Then
                            CueSheetManager.UpdateCueSheet(consolidatedFile, Nothing)
                        End If
                    End If
                    ' Files outside the library are moved when the saved setting asks for it.
                    ' Renames are collected and committed in the Finally block, even if a later
                    ' file throws.
                    If Settings.DialogWindowConfiguration.AutoTag.AddToLibrary AndAlso Not consolidatedFile.IsInMusicLibrary Then
                        movedToLibrary = True
                        FileManager.MoveToLibrary(MediaCategory.Music, consolidatedFile, renamedFiles, False, Nothing)
                    End If
                    Dim saveInfo As FileSaveInformation
                    ' With artwork unticked only tags are saved. Otherwise the cached thumbnail is
                    ' dropped and the picture is taken from albumPicture or built as a front cover
                    ' from imageData. A picture built from imageData always has its save
                    ' properties filled here.
                    If Not artworkCheck.Checked Then
                        saveInfo = New FileSaveInformation(consolidatedFile, batchId, True)
                    Else
                        AlbumArtworkManager.ThumbCache.DeletePicture(consolidatedFile, False)
                        Dim savePicture As Picture
                        If albumPicture IsNot Nothing Then
                            savePicture = albumPicture
                        Else
                            If Not imageData.HasValue Then
                                savePicture = Nothing
                            Else
                                savePicture = New Picture(PictureCategory.FrontCover, imageData)
                            End If
                            albumPicturePropertiesSet = False
                        End If
                        If savePicture Is Nothing Then
                            saveInfo = New FileSaveInformation(consolidatedFile, batchId, True)
                        Else
                            If Not albumPicturePropertiesSet Then
                                ArtworkHelper.SetSaveArtworkToInformation(consolidatedFile, savePicture)
                            End If
                            ' The new picture replaces the file's first picture, or becomes its
                            ' only one, and is marked as primary.
                            Dim pictures As List(Of Picture) = consolidatedFile.GetPictures()
                            If pictures.Count = 0 Then
                                pictures.Add(savePicture)
                            Else
                                pictures(0) = savePicture
                            End If
                            consolidatedFile.Artwork.SetPrimaryPicture(savePicture.Properties)
                            saveInfo = New FileSaveInformation(consolidatedFile, pictures, batchId, True)
                        End If
                    End If
                    saveInformation.Add(saveInfo)
                Next
            Finally
                FileManager.CommitRenamedFiles(renamedFiles)
            End Try
            ' Saving runs once for the whole batch, after every move and rename has been
            ' committed.
            FileManager.SaveFiles(saveInformation, True)
            Library.Stats.IsDirty = True
            MusicBeeApplication.OnNotifyFilesUpdated(updatedFiles, TagCode.None, movedToLibrary)
            OnPanelClosing(DialogResult.OK)
        Catch ex As Exception
            ' On failure the panel is re-enabled and the error reported, so the user can retry or
            ' cancel.
            Me.Enabled = True
            Me.Cursor = Cursors.Default
            ErrorHandler.ReportError(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the ticked album-level fields into a file. Unticked fields stay as they are, except
    ''' that an unticked album artist is cleared when that field is in the field list and the files
    ''' are not a single virtual set.
    ''' </summary>
    Private Sub AssignAlbumTags(file As MediaFile)
        If Not albumArtistCheck.Checked Then
            If Settings.DialogWindowConfiguration.AutoTag.AlbumFields.Contains(TagCode.AlbumArtist) AndAlso Not isSingleVirtualFile Then
                file(TagCode.AlbumArtist) = ""
            End If
        Else
            file(TagCode.AlbumArtist) = albumArtist.Text
        End If
        If composerCheck.Checked Then
            ' The extra composer list is cleared so it cannot disagree with the new composer text.
            file(TagCode.ComposerPeople) = ""
            file(TagCode.Composer) = composer.Text
        End If
        If albumCheck.Checked Then
            file(TagCode.Album) = album.Text
        End If
        If publisherCheck.Checked Then
            file(TagCode.Publisher) = publisher.Text
        End If
        ' The disc box writes both disc number and disc count.
        If discNoCheck.Checked Then
            file(TagCode.DiscNo) = discNo.Text
            file(TagCode.DiscCount) = discCount.Text
        End If
        If yearCheck.Checked Then
            file(TagCode.Year) = year.Text
        End If
        ' Genre text is split into values: one value goes straight into Genre and clears
        ' GenreSplits. Several values put the first in Genre and all of them, joined by null
        ' characters, in GenreSplits; for Rock and Pop, Genre is Rock and GenreSplits holds both.
        If genreCheck.Checked Then
            Dim genreValues As String() = StringHelper.GetSplitValues(genre.Text)
            If genreValues.Length <= 1 Then
                file(TagCode.Genre) = genre.Text
                file(TagCode.GenreSplits) = ""
                Return
            End If
            file(TagCode.Genre) = genreValues(0)
            file(TagCode.GenreSplits) = StringHelper.GetCombinedValue(genreValues, ChrW(0))
        End If
    End Sub

    ''' <summary>
    ''' Orders search results by the host's position in the configured provider list, then album
    ''' artist, OtherTags, year, FileKind, publisher and album (text ignoring case), and finally
    ''' disc number.
    ''' </summary>
    Private Class ReleaseComparer
        Implements IComparer(Of RequestResponse)
        Public Function Compare(item1 As RequestResponse, item2 As RequestResponse) As Integer Implements IComparer(Of RequestResponse).Compare
            If item1.Host <> item2.Host Then Return Settings.TaggingSettings.MetaData.TagProviders.IndexOf(item1.Host) - Settings.TaggingSettings.MetaData.TagProviders.IndexOf(item2.Host)
            Dim i = String.Compare(item1.Tags(TagCode.AlbumArtist), item2.Tags(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase)
            If i <> 0 Then Return i
            i = String.Compare(item1.Tags(TagCode.OtherTags), item2.Tags(TagCode.OtherTags), StringComparison.OrdinalIgnoreCase)
            If i <> 0 Then Return i
            Dim year1 As Integer
            ' A year that is not a number counts as Integer.MaxValue, so a release with "1998"
            ' sorts before one with no year; two missing years tie and fall through to the next
            ' key.
            If Not Integer.TryParse(item1.Tags(TagCode.Year), year1) Then year1 = Integer.MaxValue
            Dim year2 As Integer
            If Not Integer.TryParse(item2.Tags(TagCode.Year), year2) Then year2 = Integer.MaxValue
            If year1 <> year2 Then Return year1 - year2
            i = String.Compare(item1.Tags(TagCode.FileKind), item2.Tags(TagCode.FileKind), StringComparison.OrdinalIgnoreCase)
            If i <> 0 Then Return i
            i = String.Compare(item1.Tags(TagCode.Publisher), item2.Tags(TagCode.Publisher), StringComparison.OrdinalIgnoreCase)
            If i <> 0 Then Return i
            i = String.Compare(item1.Tags(TagCode.Album), item2.Tags(TagCode.Album), StringComparison.OrdinalIgnoreCase)
            If i <> 0 Then Return i
            Dim discNo1 As Integer
            ' A disc number that is not a number compares as 0.
            Integer.TryParse(item1.Tags(TagCode.DiscNo), discNo1)
            Dim discNo2 As Integer
            Integer.TryParse(item2.Tags(TagCode.DiscNo), discNo2)
            Return (discNo1 - discNo2)
        End Function
    End Class

End Class
