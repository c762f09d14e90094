' Lists the artists, albums or soundtrack titles found in a set of media files and fetches artwork
' for the checked rows, either saving it straight away or first showing candidate pictures from
' several providers so the user can choose. Load calls SetItems, which builds backingItems; the
' virtual list view reads that array through retrieve handlers. actionButton_Click starts a task
' thread that runs ExecuteRetrieveImages, which calls ExecuteRetrieveItem for each included row
' and posts status to the UI thread through ShowMessage. In preview mode, the per-row link arrays
' in downloadLinks and the chosen column in selectedPictureIndices drive ShowPreviewResults, which
' starts one background thread per provider picture and caches downloads as .dat files under
' tempArtworkPath for the save methods to read. For soundtracks, titles with no match return in an
' edit mode where the user types movie names, which are stored as title-to-movie mappings.
Imports System.Threading

Partial Friend NotInheritable Class ArtworkDownloaderPanel
    Inherits Controls.DesignerPanel

    ''' <summary>
    ''' The declared order matters because CheckedNameComparer subtracts these integer values, so
    ''' rows within a checked group sort None, Processing, LowQuality, NoMatch, Downloaded.
    ''' </summary>
    Private Enum DownloadStatus
        None
        Processing
        LowQuality
        NoMatch
        Downloaded
    End Enum

    ''' <summary>
    ''' One list row, shared by the UI thread and the worker threads: workers change Checked and
    ''' Code, while ShowMessage changes Status and Message on the UI thread.
    ''' </summary>
    Private Class DownloadInformation
        ''' <summary>
        ''' Whether the row is processed by the next action; in preview mode it also marks whether a
        ''' picture has been chosen for saving.
        ''' </summary>
        Public [Checked] As Boolean
        ''' <summary>
        ''' Set only for soundtrack titles that already have a cached picture; select-all, name
        ''' clicks and ItemCheck all refuse to change such rows.
        ''' </summary>
        Public Disabled As Boolean
        ''' <summary>
        ''' Movie code taken from a stored mapping or from a lookup; the literal "null" marks a
        ''' failed lookup, so a later run ignores it and searches by name again.
        ''' </summary>
        Public Code As String
        Public Name As String
        ''' <summary>
        ''' Movie name typed by the user; when it is not Nothing it replaces Name in the movie
        ''' search and is shown in the movie column.
        ''' </summary>
        Public OverrideName As String
        Public Status As DownloadStatus
        Public Message As String
        ''' <summary>
        ''' Rows that start unchecked already have local artwork, so they start as Downloaded; for
        ''' example, an artist who already has a user picture gets Checked False and Status
        ''' Downloaded.
        ''' </summary>
        Public Sub New(ByVal [checked] As Boolean, ByVal name As String)
            Me.Checked = [checked]
            Me.Name = name
            Me.Status = If([checked], DownloadStatus.None, DownloadStatus.Downloaded)
        End Sub
    End Class

    ''' <summary>
    ''' Sorts checked rows before unchecked ones, then orders by status, then by name using the
    ''' media file name comparison.
    ''' </summary>
    Private NotInheritable Class CheckedNameComparer
        Inherits Comparer(Of DownloadInformation)

        Public Overrides Function Compare(ByVal item1 As DownloadInformation, ByVal item2 As DownloadInformation) As Integer
            If item1.Checked <> item2.Checked Then
                Return If(item1.Checked, -1, 1)
            End If
            ' Status values are small, so the subtraction cannot overflow; for example, checked
            ' LowQuality (2) against checked None (0) gives 2, which puts the None row first.
            Dim statusOrder As Integer = CInt(item1.Status) - CInt(item2.Status)
            If statusOrder <> 0 Then
                Return statusOrder
            End If
            Return Media.MediaFileComparer.CompareNames(item1.Name, item2.Name, False)
        End Function
    End Class

    ''' <summary>
    ''' True while the retrieval task runs; OnFormClosing asks for confirmation before it aborts an
    ''' active run.
    ''' </summary>
    Public IsActive As Boolean = False

    ''' <summary>
    ''' Selects which of the three flows (artist thumbs, album covers, movie backdrops) every method
    ''' below follows.
    ''' </summary>
    Public DownloadCategory As ArtworkDownloadCategory
    ''' <summary>
    ''' Counts successful saves; each save pass resets it before it starts counting.
    ''' </summary>
    Public TotalImagesSaved As Integer = 0

    Private ReadOnly parentDialog As ArtworkDownloaderDialog
    ''' <summary>
    ''' Set when the user picks a downloaded provider picture in preview mode; if it is still set on
    ''' close, the user is asked whether to save.
    ''' </summary>
    Private isDirty As Boolean = False
    ''' <summary>
    ''' The first action click lays out the panel and starts the search; later clicks either save
    ''' the previews or run the search again in movie edit mode.
    ''' </summary>
    Private firstIteration As Boolean = True
    Private isPreviewMode As Boolean = False
    ''' <summary>
    ''' Snapshot of the checked rows taken at each action click, indexed like backingItems; the
    ''' worker visits only rows marked True here.
    ''' </summary>
    Private includeItems() As Boolean
    Private files As IList(Of Media.MediaFile)
    ''' <summary>
    ''' For each row, the (host, url) pairs returned by the query, or Nothing until the row is
    ''' searched. Inner index i feeds preview column i+1, and the array also serves as the lock
    ''' object for this field and for selectedPictureIndices.
    ''' </summary>
    Private downloadLinks As KeyValuePair(Of Media.WebHost, Url)()()
    ''' <summary>
    ''' Rows that were searched on demand when selected in preview without being checked; it stops a
    ''' row from being fetched twice and is added to the totals passed to the status methods.
    ''' </summary>
    Private ReadOnly lateDownloadedIndices As New List(Of Integer)
    ''' <summary>
    ''' Rows whose column 0 holds a pasted picture, which is stored in the temp folder as "&lt;local
    ''' name&gt;_0.dat".
    ''' </summary>
    Private ReadOnly pastedIndices As New HashSet(Of Integer)
    ''' <summary>
    ''' Chosen preview column for each row: -1 means none, 0 means the current or pasted picture,
    ''' and n means the picture at downloadLinks index n-1.
    ''' </summary>
    Private selectedPictureIndices() As Integer
    ''' <summary>
    ''' Maps each album row key "Album - AlbumArtist" to all of its files; it is built only for
    ''' album covers, and lookups and queries use the first file.
    ''' </summary>
    Private albumFiles As Dictionary(Of String, List(Of Media.MediaFile))
    Private totalCheckedItems As Integer
    ''' <summary>
    ''' Downloaded and pasted image data are cached here as "&lt;local name&gt;_&lt;host
    ''' number&gt;.dat", so a picture already fetched is read back rather than downloaded again.
    ''' </summary>
    Private tempArtworkPath As FolderLocation = FolderLocation.BuildPath(Settings.EnvironmentSettings.ApplicationDataPath, "TempDownloadedArtwork")

    ''' <summary>
    ''' Maps artist preview columns 1 and 2 to a host; SaveArtistThumb uses it to name the temp file
    ''' and to choose how the picture is stored.
    ''' </summary>
    Private ReadOnly artistHosts() As Media.WebHost = {Media.WebHost.FanArt, Media.WebHost.LastFm}

    ''' <summary>
    ''' Loaded once in the constructor and updated in place by SaveTitleToMovieMapping before it is
    ''' persisted.
    ''' </summary>
    Private movieMapping As Dictionary(Of String, Media.SoundTrackMapping)

    ''' <summary>
    ''' Soundtrack rows for which no picture was saved; when a run completes they become the list
    ''' shown in movie edit mode.
    ''' </summary>
    Private ReadOnly unmatchedItems As New List(Of DownloadInformation)
    Private isMovieEditMode As Boolean = False
    Private isSoundtracksOnly As Boolean = True
    ''' <summary>
    ''' The row that the floating movie edit box is currently editing.
    ''' </summary>
    Private movieNameIndex As Integer = 0
    ''' <summary>
    ''' The four preview arrays below run in parallel, one slot per preview column, and are created
    ''' on the first preview run.
    ''' </summary>
    Private previewPicture() As Controls.PictureBox
    Private previewLabel() As Controls.Label
    Private previewSizeLabel() As Controls.Label
    ''' <summary>
    ''' Data source for the virtual list; SetItems and the unmatched-title switch each replace it as
    ''' a whole, after which the list needs AddItems and an invalidate.
    ''' </summary>
    Private backingItems() As DownloadInformation
    Private previewDownloader() As Thread
    Private task As TaskManager.TaskThread = Nothing
    Private ReadOnly selectColumn As New Controls.ListView.ColumnHeader
    Private ReadOnly nameColumn As New Controls.ListView.ColumnHeader
    Private ReadOnly movieColumn As New Controls.ListView.ColumnHeader
    Private ReadOnly messageColumn As New Controls.ListView.ColumnHeader

    ''' <summary>
    ''' The handlers are attached only at the end, so setting the initial checked values here does
    ''' not fire them.
    ''' </summary>
    Public Sub New(ByVal parent As ArtworkDownloaderDialog)

        Me.parentDialog = parent
        Me.SuspendLayout()
        Me.InitializeComponent()

        'get movie mapping
        Me.movieMapping = Media.SoundtrackPictureManager.GetTitleToMovieMapping

        'set initial values
        Me.DownloadCategory = CType(Settings.DialogWindowConfiguration.ArtworkDownloader.Category, ArtworkDownloadCategory)
        Me.previewPictures.Checked = Settings.DialogWindowConfiguration.ArtworkDownloader.Preview

        ' set column properties
        Me.selectColumn.Text = ""
        ' The first column holds only the check box, so its width is fixed at 21 pixels.
        Me.selectColumn.Width = 21
        Me.selectColumn.MinimumWidth = 21
        Me.selectColumn.MaximumWidth = 21
        Me.nameColumn.Tag = "nameColumn"
        Me.movieColumn.Tag = "movieColumn"
        Me.movieColumn.Text = "movie"
        Me.messageColumn.Tag = "messageColumn"
        Me.messageColumn.Text = "status"
        Me.fileList.Columns = New Controls.ListView.ColumnHeader() {Me.selectColumn, Me.nameColumn, Me.movieColumn, Me.messageColumn}

        ' set virtualised view properties
        Me.fileList.SetRetrieveHandlers(AddressOf Me.fileList_GetSubItemText, AddressOf Me.fileList_GetItemChecked, AddressOf Me.fileList_SetItemChecked)

        ' set localisation
        Localisation.SetTranslatedValues("ArtA", Me.Controls)
        Me.findSoundTracksInfo2.Font = Fonts.Small

        ' set font based on text
        Me.ScaleToFont()

        ' update border color
        Me.missingTitlesInfo.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.infoLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.previewInfo.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        ' init settings
        If Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes = 0 Then
            Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes = 1
        End If

        ' The three include boxes are lined up to the right of the artist option, with DPI-scaled
        ' gaps.
        Me.includeArtists.Left = Me.findArtistPictures.Right + Display.DpiScaledPx(10)
        Me.includeAlbumArtists.Left = Me.includeArtists.Right + Display.DpiScaledPx(5)
        Me.includeComposers.Left = Me.includeAlbumArtists.Right + Display.DpiScaledPx(5)

        Me.includeArtists.Checked = (Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes And 1) = 1
        Me.includeAlbumArtists.Checked = (Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes And 2) = 2
        Me.includeComposers.Checked = (Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes And 4) = 4

        Me.selectAllCheck.Checked = True
        Me.selectAllCheck.Left = Me.fileList.Left + 5

        ' set height
        Me.fileList.FitHeight(7)

        ' set colors
        Me.highlightLine.Colors.Default.BackColor = Settings.CurrentTheme.Colors.InputPanel.Default(0.5)
        Me.closeButton.Text = Localisation.CancelValue

        ' Resuming layout before the handlers are attached means the initial Checked assignments
        ' above, such as the preview box, do not trigger SetControlState.
        Me.ResumeLayout()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.selectAllCheck.Click, AddressOf Me.selectAllCheck_Click
        AddHandler Me.findAlbumCovers.Click, AddressOf Me.findItem_Click
        AddHandler Me.findArtistPictures.Click, AddressOf Me.findItem_Click
        AddHandler Me.includeArtists.Click, AddressOf Me.findItem_Click
        AddHandler Me.includeAlbumArtists.Click, AddressOf Me.findItem_Click
        AddHandler Me.includeComposers.Click, AddressOf Me.findItem_Click
        AddHandler Me.findSoundTracks.Click, AddressOf Me.findItem_Click
        AddHandler Me.findSoundtracksOnly.Click, AddressOf Me.findSoundtracksOnly_Click
        AddHandler Me.fileList.ItemCheck, AddressOf Me.fileList_ItemCheck
        AddHandler Me.fileList.Scroll, AddressOf Me.fileList_Scroll
        AddHandler Me.fileList.MouseClick, AddressOf Me.fileList_MouseClick
        AddHandler Me.fileList.SelectedIndexChanged, AddressOf Me.fileList_SelectedIndexChanged
        AddHandler Me.movieEditBox.KeyDown, AddressOf Me.movieEditBox_KeyDown
        AddHandler Me.movieEditBox.TabKeyPressed, AddressOf Me.movieEditBox_TabKeyPressed
        AddHandler Me.previewPictures.CheckedChanged, AddressOf Me.previewPictures_CheckedChanged
        AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
        AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
        AddHandler Me.saveAllButton.Click, AddressOf Me.saveAllButton_Click
    End Sub

    ''' <summary>
    ''' Stops the retrieval task with a dialog, then any preview threads, and clears IsActive so a
    ''' later close does not ask again.
    ''' </summary>
    Private Sub Abort()
        If Me.task IsNot Nothing Then
            Me.task.AbortWithDialog()
            Me.task = Nothing
        End If
        Me.AbortPreviewDownloader()
        Me.IsActive = False
    End Sub

    ''' <summary>
    ''' Threads that have already finished are left in their slots; only live ones are aborted and
    ''' cleared.
    ''' </summary>
    Private Sub AbortPreviewDownloader()
        If Me.previewDownloader Is Nothing Then
            Return
        End If
        For i As Integer = 0 To Me.previewDownloader.Length - 1
            If Me.previewDownloader(i) Is Nothing OrElse Not Me.previewDownloader(i).IsAlive Then
                Continue For
            End If
            Me.previewDownloader(i).Abort()
            Me.previewDownloader(i) = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Order matters: the edit box is closed first, then an active run is confirmed, then the work
    ''' is aborted, and only then are unsaved preview choices offered for saving.
    ''' </summary>
    Public Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Escape while the movie edit box is open closes only the box, not the dialog.
        If Me.movieEditBox.Visible AndAlso Win32.IsKeyDown(Keys.Escape) Then
            e.Cancel = True
            Me.movieEditBox.Visible = False
            Return
        End If
        ' Only user or owner closing asks for confirmation; other close reasons abort without a
        ' prompt.
        If Me.IsActive AndAlso (e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing) Then
            If MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Exclamation, Localisation.GetTranslation("ArtA.msg.Iasbret", "Images are still being retrieved - do you want to abort the process?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                e.Cancel = True
            End If
        End If
        If e.Cancel Then
            Return
        End If
        ' The run is aborted before the save prompt, so no worker changes the selections while
        ' they are being saved.
        Me.Abort()
        If Not Me.isDirty Then
            Return
        End If

        ' Yes saves the previewed choices for artist or album runs, No discards them, and Cancel
        ' keeps the dialog open.
        Dim dr As DialogResult = MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("NPL.msg.Oomvhbc-dy", "One or more values has been changed - do you want to save the changes?"), MessageBoxButtons.YesNoCancel, DialogResult.Cancel)
        If dr = DialogResult.Cancel Then
            e.Cancel = True
            Return
        ElseIf dr = DialogResult.Yes Then
            If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                Me.SavePreviewedArtistThumbs()
            ElseIf Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover Then
                Me.SavePreviewedAlbumCovers()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A category of None keeps the category restored from settings in the constructor.
    ''' </summary>
    Public Sub Load(ByVal files As IList(Of Media.MediaFile), ByVal defaultCategory As ArtworkDownloadCategory)
        Me.files = files
        If defaultCategory <> ArtworkDownloadCategory.None Then
            Me.DownloadCategory = defaultCategory
        End If
        Select Case Me.DownloadCategory
            Case ArtworkDownloadCategory.ArtistThumb
                Me.findArtistPictures.Checked = True
                Me.ActiveControl = Me.findArtistPictures
            Case ArtworkDownloadCategory.AlbumCover
                Me.findAlbumCovers.Checked = True
                Me.ActiveControl = Me.findAlbumCovers
            Case ArtworkDownloadCategory.MovieBackdrop
                Me.findSoundTracks.Checked = True
                Me.ActiveControl = Me.findSoundTracks
        End Select
        ' SetControlState must run before SetItems so the include boxes and the soundtrack option
        ' match the chosen category.
        Me.SetControlState()
        ' The soundtracks-only filter starts on only if at least one file has a Soundtrack or
        ' Musical genre; SetItems also accepts OST once the filter is on.
        Me.isSoundtracksOnly = False
        For i As Integer = 0 To files.Count - 1
            Dim genres() As String = files.Item(i).GetTagValues(Media.TagCode.Genre)
            If StringHelper.IsInList(genres, "Soundtrack", Integer.MaxValue) OrElse StringHelper.IsInList(genres, "Musical", Integer.MaxValue) Then
                Me.isSoundtracksOnly = True
                Exit For
            End If
        Next
        Me.findSoundtracksOnly.Checked = Me.isSoundtracksOnly
        Me.SetItems()
    End Sub

    ''' <summary>
    ''' Rebuilds backingItems from files for the current category, sets the column layout, removes
    ''' duplicate names case-insensitively and sorts the rows.
    ''' </summary>
    Private Sub SetItems()
        Me.fileList.SelectedIndex = -1
        Me.fileList.Clear()

        Me.nameColumn.UnconstrainedWidth = 0
        Me.movieColumn.UnconstrainedWidth = 0
        Me.messageColumn.UnconstrainedWidth = 0

        Dim coverDownloadInfo As New List(Of DownloadInformation)
        Dim coverDownloadNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim localDownloads As HashSet(Of String) = Nothing
        Dim cachedDownloads As HashSet(Of String) = Nothing
        Dim mapping As Media.SoundTrackMapping
        Select Case Me.DownloadCategory
            Case ArtworkDownloadCategory.ArtistThumb
                'restore the artist types that the user selected (artists when none are selected)
                Me.SetArtistTypes()

                Me.nameColumn.Width = 323
                Me.movieColumn.Width = 0
                Me.messageColumn.Width = 230
                ' FitColumns adjusts the widths set above; a zero movie column hides it outside
                ' the soundtrack flow.
                Me.fileList.FitColumns()
                Me.nameColumn.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Artist)
            Case ArtworkDownloadCategory.AlbumCover
                Me.nameColumn.Width = 323
                Me.movieColumn.Width = 0
                Me.messageColumn.Width = 230
                Me.fileList.FitColumns()
                Me.nameColumn.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Album)
            Case ArtworkDownloadCategory.MovieBackdrop
                Me.nameColumn.Width = 220
                Me.movieColumn.Width = 210
                Me.messageColumn.Width = 160
                Me.fileList.FitColumns()
                Me.nameColumn.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Album)
        End Select
        If Localisation.AllowLowerCase Then
            Me.nameColumn.Text = Me.nameColumn.Text.ToLower
        End If

        ' Refreshing before the scan shows the empty list with its new headers and the wait cursor
        ' while files are being read.
        Me.fileList.Refresh()
        Me.fileList.Cursor = Cursors.WaitCursor

        Select Case Me.DownloadCategory
            Case ArtworkDownloadCategory.ArtistThumb
                ' Both sets hold local file names, so each artist is checked through
                ' GetLocalFilename and not through the raw name.
                localDownloads = Media.ArtistManager.ThumbCache.GetUserArtistPictureFilenames()
                cachedDownloads = Media.ArtistManager.ThumbCache.GetCachedArtistFilenames()
            Case ArtworkDownloadCategory.AlbumCover
                Me.albumFiles = New Dictionary(Of String, List(Of Media.MediaFile))(StringComparer.OrdinalIgnoreCase)
            Case ArtworkDownloadCategory.MovieBackdrop
                localDownloads = Media.SoundtrackPictureManager.GetCachedTitles
        End Select

        For Each file As Media.MediaFile In files
            Select Case Me.DownloadCategory
                Case ArtworkDownloadCategory.ArtistThumb
                    Dim artists As New List(Of String)
                    ' Which tag values count as artists depends on the bits that SetArtistTypes
                    ' has just saved.
                    If (Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes And 1) = 1 Then
                        artists.AddRange(file.GetTagValuesWithRoleStripped(Media.TagCode.Artist))
                    End If
                    If (Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes And 2) = 2 Then
                        artists.Add(file(Media.TagCode.AlbumArtist))
                    End If
                    If (Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes And 4) = 4 Then
                        artists.AddRange(file.GetTagValues(Media.TagCode.Composer))
                    End If
                    For Each artist As String In artists
                        ' Empty names are skipped, and so are names already added from an earlier
                        ' file, because HashSet.Add returns False for a duplicate.
                        If String.IsNullOrEmpty(artist) OrElse Not coverDownloadNames.Add(artist) Then
                            Continue For
                        End If
                        Dim localFilename As String = FileLocation.GetLocalFilename(artist)
                        ' A row is checked when the artist has no user picture; if only a cached
                        ' picture exists, it is marked LowQuality. For example, an artist with
                        ' just a cached thumbnail gets Checked True and Status LowQuality.
                        Dim downloadInfo As New DownloadInformation(Not localDownloads.Contains(localFilename), artist)
                        If downloadInfo.Checked AndAlso cachedDownloads.Contains(localFilename) Then
                            downloadInfo.Status = DownloadStatus.LowQuality
                        End If
                        coverDownloadInfo.Add(downloadInfo)
                    Next
                Case ArtworkDownloadCategory.AlbumCover
                    ' Keying by album and album artist keeps same-named albums by different album
                    ' artists apart, for example "Blue - Artist A" and "Blue - Artist B".
                    Dim name As String = file(Media.TagCode.Album) & " - " & file(Media.TagCode.AlbumArtist)
                    ' Files without an album value are skipped entirely.
                    If file.AlbumHasValue Then
                        If coverDownloadNames.Add(name) Then
                            Dim downloadInfo As New DownloadInformation(Not Media.AlbumArtworkManager.LocalArtworkExists(file), name)
                            coverDownloadInfo.Add(downloadInfo)
                        End If
                        Dim albumFileList As List(Of Media.MediaFile) = Nothing
                        ' Every file of the album is collected, including files after the first,
                        ' because saving artwork writes to all of them.
                        If Not Me.albumFiles.TryGetValue(name, albumFileList) Then
                            albumFileList = New List(Of Media.MediaFile)
                            Me.albumFiles.Add(name, albumFileList)
                        End If
                        albumFileList.Add(file)
                    End If
                Case ArtworkDownloadCategory.MovieBackdrop
                    ' The album alone is the name when artist and album artist match, ignoring
                    ' case; otherwise the title is appended. For example, artist "X", album artist
                    ' "Y", album "Score" and title "Theme" give "Score--Theme".
                    Dim name As String = If(String.Compare(file(Media.TagCode.Artist), file(Media.TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) = 0, file(Media.TagCode.Album), file(Media.TagCode.Album) & "--" & file(Media.TagCode.Title))
                    Dim genres() As String = file.GetTagValues(Media.TagCode.Genre)
                    ' A title is listed only if it has an album, passes the soundtracks-only genre
                    ' filter when that is on, and has not been added already.
                    If file.AlbumHasValue AndAlso (Not Me.isSoundtracksOnly OrElse StringHelper.IsInList(genres, "Soundtrack", Integer.MaxValue) OrElse StringHelper.IsInList(genres, "Musical", Integer.MaxValue) OrElse StringHelper.IsInList(genres, "OST", Integer.MaxValue)) AndAlso coverDownloadNames.Add(name) Then
                        ' Titles that already have a cached picture start unchecked and Disabled,
                        ' so select-all and clicks leave them alone.
                        Dim downloadInfo As New DownloadInformation(Not localDownloads.Contains(FileLocation.GetLocalFilename(name)), name)
                        downloadInfo.Disabled = Not downloadInfo.Checked
                        ' A stored mapping fills in the code and movie name; for a checked row, a
                        ' mapping with a code unchecks it as NoMatch, while a mapping without a
                        ' code leaves it checked with status None.
                        If Me.movieMapping.TryGetValue(name, mapping) Then
                            downloadInfo.Code = mapping.ImdbCode
                            downloadInfo.OverrideName = mapping.Movie
                            If downloadInfo.Checked Then
                                If String.IsNullOrEmpty(mapping.ImdbCode) Then
                                    downloadInfo.Status = DownloadStatus.None
                                Else
                                    downloadInfo.Checked = False
                                    downloadInfo.Status = DownloadStatus.NoMatch
                                End If
                            End If
                        End If
                        coverDownloadInfo.Add(downloadInfo)
                    End If
            End Select
        Next
        ' The rows are sorted, then copied to the array the list reads; the list itself receives
        ' only the count.
        coverDownloadInfo.Sort(New CheckedNameComparer)
        Me.backingItems = coverDownloadInfo.ToArray()
        Me.fileList.AddItems(coverDownloadInfo.Count)
        Me.fileList.InvalidateGrid()
        Me.fileList.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Rebuilds the saved ArtistTypes bits from the three check boxes, falling back to 1 when none
    ''' is ticked; for example, ticking only composers stores 4.
    ''' </summary>
    Private Sub SetArtistTypes()
        Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes = 0
        If Me.includeArtists.Checked Then
            Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes = Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes Or 1
        End If
        If Me.includeAlbumArtists.Checked Then
            Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes = Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes Or 2
        End If
        If Me.includeComposers.Checked Then
            Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes = Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes Or 4
        End If
        If Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes = 0 Then
            Settings.DialogWindowConfiguration.ArtworkDownloader.ArtistTypes = 1
        End If
    End Sub

    ''' <summary>
    ''' Disabled rows keep their state; every other row takes the value of the select-all box.
    ''' </summary>
    Private Sub selectAllCheck_Click(ByVal sender As Object, ByVal e As EventArgs)
        For Each item As DownloadInformation In Me.backingItems
            If item.Disabled Then
                Continue For
            End If
            item.Checked = Me.selectAllCheck.Checked
        Next
        Me.fileList.Refresh()
    End Sub

    ''' <summary>
    ''' Column 0 is the check box and returns empty text; column 2 shows the typed movie name, or
    ''' the plain name for disabled rows that have none; a status of None shows nothing.
    ''' </summary>
    Private Function fileList_GetSubItemText(ByVal itemIndex As Integer, ByVal colIndex As Integer) As String
        Dim item As DownloadInformation = Me.backingItems(itemIndex)
        Select Case colIndex
            Case 1
                ' Name
                Return item.Name
            Case 2
                ' Movie correlation
                Return If(item.Disabled AndAlso item.OverrideName Is Nothing, item.Name, item.OverrideName)
            Case 3
                ' Download status
                Select Case item.Status
                    Case DownloadStatus.Processing
                        Return item.Message
                    Case DownloadStatus.LowQuality
                        Return Localisation.GetTranslation("ArtA.msg.Lqicach", "Low quality image cached")
                    Case DownloadStatus.NoMatch
                        Return Localisation.NoMatch
                    Case DownloadStatus.Downloaded
                        Return Localisation.GetTranslation("ArtA.msg.Aadownl", "Image already downloaded")
                End Select
        End Select
        Return ""
    End Function

    Private Function fileList_GetItemChecked(ByVal itemIndex As Integer) As Boolean
        Return Me.backingItems(itemIndex).Checked
    End Function

    Private Sub fileList_SetItemChecked(ByVal itemIndex As Integer, ByVal checked As Boolean)
        Me.backingItems(itemIndex).Checked = checked
    End Sub

    ''' <summary>
    ''' A disabled row, or a preview row with no chosen picture (-1), is forced to unchecked before
    ''' the new state is stored.
    ''' </summary>
    Private Sub fileList_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        If Me.backingItems(e.Index).Disabled OrElse (Me.isPreviewMode AndAlso Me.selectedPictureIndices(e.Index) = -1) Then
            e.NewValue = CheckState.Unchecked
        End If
        Me.backingItems(e.Index).Checked = e.NewValue = CheckState.Checked
    End Sub

    ''' <summary>
    ''' The edit box floats over a row, so scrolling commits its text and hides it instead of
    ''' leaving it over the wrong row.
    ''' </summary>
    Private Sub fileList_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        If Me.movieEditBox.Visible Then
            Me.SaveMovieName()
            Me.movieEditBox.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' A click on the name column toggles the check outside preview mode. In the soundtrack flow, a
    ''' click on the movie column, or on the check column of a checked row, opens the movie editor
    ''' for that row.
    ''' </summary>
    Private Sub fileList_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim hitInfo As Controls.ListViewHitInfo = Me.fileList.GetHitInformation(e)
        If hitInfo.ItemIndex = -1 Then
            Return
        End If
        If hitInfo.ColumnIndex = 1 AndAlso hitInfo.ItemIndex <> -1 AndAlso Not Me.isPreviewMode AndAlso Not Me.backingItems(hitInfo.ItemIndex).Disabled Then
            Me.backingItems(hitInfo.ItemIndex).Checked = Not Me.backingItems(hitInfo.ItemIndex).Checked
            Me.fileList.Refresh()
            Return
        End If
        If Me.DownloadCategory <> ArtworkDownloadCategory.MovieBackdrop Then
            Return
        End If
        If (hitInfo.ColumnIndex <> 2 AndAlso (hitInfo.ColumnIndex <> 0 OrElse Not Me.backingItems(hitInfo.ItemIndex).Checked)) Then
            Return
        End If
        Me.SetMovieNameToIndex(hitInfo.ItemIndex)
        Me.movieEditBox.Visible = True
        Me.movieEditBox.BringToFront()
        Me.movieEditBox.Select()
    End Sub

    ''' <summary>
    ''' In preview mode, changing the selected row redraws the picture strip for that row.
    ''' </summary>
    Private Sub fileList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.isPreviewMode AndAlso Me.fileList.SelectedIndex <> -1 Then
            Me.ShowPreviewResults(Me.fileList.SelectedIndex)
        End If
    End Sub

    ''' <summary>
    ''' The three find options act as one group; if neither artists nor albums is checked,
    ''' soundtracks is assumed.
    ''' </summary>
    Private Sub findItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.findArtistPictures.Checked Then
            Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb
        ElseIf Me.findAlbumCovers.Checked Then
            Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover
        Else
            Me.DownloadCategory = ArtworkDownloadCategory.MovieBackdrop
        End If
        Me.SetControlState()
        Me.SetItems()
    End Sub

    Private Sub findSoundtracksOnly_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.isSoundtracksOnly = Me.findSoundtracksOnly.Checked
        Me.SetItems()
    End Sub

    Private Sub previewPictures_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.SetControlState()
    End Sub

    ''' <summary>
    ''' The action button text is changed only before the first run, because afterwards it means
    ''' Save or Redo Search.
    ''' </summary>
    Private Sub SetControlState()
        Me.includeArtists.Enabled = Me.findArtistPictures.Checked
        Me.includeAlbumArtists.Enabled = Me.findArtistPictures.Checked
        Me.includeComposers.Enabled = Me.findArtistPictures.Checked
        Me.previewPictures.Visible = (Me.DownloadCategory <> ArtworkDownloadCategory.MovieBackdrop)
        Me.findSoundtracksOnly.Enabled = Me.findSoundTracks.Checked
        If Me.firstIteration Then
            Me.actionButton.Text = If(Not Me.findSoundTracks.Checked AndAlso Me.previewPictures.Checked, Localisation.GetTranslation("Main.btn.Preview", "Preview"), Localisation.GetTranslation("Main.btn.Execute", "Execute"))
        End If
    End Sub

    ''' <summary>
    ''' Commits the edit box text to the current row: unchanged text (by ordinal compare) does
    ''' nothing, non-empty text checks the row, and the cleared code forces the next run to look up
    ''' the typed name.
    ''' </summary>
    Private Sub SaveMovieName()
        Me.movieEditBox.Text = Me.movieEditBox.Text.Trim()
        Dim item As DownloadInformation = Me.backingItems(Me.movieNameIndex)
        If String.Compare(Me.movieEditBox.Text, item.OverrideName, StringComparison.Ordinal) = 0 Then
            Return
        End If
        If Me.movieEditBox.Text.Length > 0 Then
            item.Checked = True
        End If
        item.Code = Nothing
        item.OverrideName = Me.movieEditBox.Text
        Me.fileList.Refresh()
        Me.closeButton.Text = Localisation.CloseValue
    End Sub

    ''' <summary>
    ''' The Scroll handler is detached while TopIndex changes, or the scroll would commit and hide
    ''' the box being placed. The row is kept within the top four visible rows; for example, with
    ''' TopIndex 10 and row 15, TopIndex becomes 12.
    ''' </summary>
    Private Sub SetMovieNameToIndex(ByVal index As Integer)
        RemoveHandler Me.fileList.Scroll, AddressOf Me.fileList_Scroll
        If index - Me.fileList.TopIndex < 0 Then
            Me.fileList.TopIndex = index
        ElseIf index - Me.fileList.TopIndex > 3 Then
            Me.fileList.TopIndex = index - 3
        End If
        ' The row being left is saved before the box moves to its new row.
        If index <> Me.movieNameIndex AndAlso Me.movieEditBox.Visible Then
            Me.SaveMovieName()
        End If
        Me.movieEditBox.Text = Me.backingItems(index).OverrideName
        If Me.movieEditBox.Text.Length = 0 Then
            Me.movieEditBox.Text = Me.backingItems(index).Name
        End If
        Me.movieNameIndex = index
        ' The box is placed over the movie cell, offset by the list position and header height.
        Dim rect As Rectangle = Me.fileList(index)(2).Bounds
        rect.X = rect.X + Me.fileList.Left + 2
        rect.Y = rect.Y + Me.fileList.Top + Me.fileList.HeaderHeight
        Me.movieEditBox.Bounds = rect
        AddHandler Me.fileList.Scroll, AddressOf Me.fileList_Scroll
    End Sub

    ''' <summary>
    ''' Up and Down move within the list bounds; Enter moves to the next row, or commits and hides
    ''' the box on the last row.
    ''' </summary>
    Private Sub movieEditBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim newIndex As Integer = Me.movieNameIndex
        Dim oldIndex As Integer = newIndex
        If e.KeyCode = Keys.Up Then
            If newIndex > 0 Then
                newIndex -= 1
            End If
        ElseIf e.KeyCode = Keys.Down Then
            If newIndex < Me.fileList.ItemCount - 1 Then
                newIndex += 1
            End If
        ElseIf e.KeyCode = Keys.Enter Then
            If newIndex < Me.fileList.ItemCount - 1 Then
                newIndex += 1
            Else
                Me.SaveMovieName()
                Me.movieEditBox.Visible = False
            End If
        End If

        If newIndex <> oldIndex Then
            Me.SetMovieNameToIndex(newIndex)
        End If
    End Sub

    ''' <summary>
    ''' Tab moves forward; any other key reported here moves back one row.
    ''' </summary>
    Private Sub movieEditBox_TabKeyPressed(ByVal sender As Object, ByVal keyData As Keys)
        If keyData = Keys.Tab Then
            If Me.movieNameIndex < Me.fileList.ItemCount - 1 Then
                Me.SetMovieNameToIndex(Me.movieNameIndex + 1)
            End If
        Else
            If Me.movieNameIndex > 0 Then
                Me.SetMovieNameToIndex(Me.movieNameIndex - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The sender Tag is the preview column. Album columns beyond the configured providers are
    ''' placeholders and ignore clicks.
    ''' </summary>
    Private Sub picture_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.fileList.Focus()
        Dim itemIndex As Integer = Me.fileList.SelectedIndex
        Dim pictureIndex As Integer = CInt(CType(sender, Control).Tag)
        If Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover AndAlso pictureIndex > Settings.TaggingSettings.Artwork.Providers.Count Then
            Return
        End If

        ' A provider column is selectable only when the row has been searched and the link at
        ' column-1 is not empty; column 0 always goes through to SelectPicture.
        If itemIndex = -1 OrElse (pictureIndex <> 0 AndAlso (Me.downloadLinks(itemIndex) Is Nothing OrElse Me.downloadLinks(itemIndex)(pictureIndex - 1).Value.IsEmpty)) Then
            Return
        End If
        Me.SelectPicture(pictureIndex)
    End Sub

    ''' <summary>
    ''' Only one column is highlighted at a time. Column 0 counts as a choice only when a pasted
    ''' picture exists; otherwise clicking it clears the choice to -1 and unchecks the row.
    ''' </summary>
    Private Sub SelectPicture(ByVal selectedPictureIndex As Integer)
        Dim itemIndex As Integer = Me.fileList.SelectedIndex
        For i As Integer = 0 To Me.previewPicture.Length - 1
            Me.previewLabel(i).Font = Fonts.Default
            If (i <> selectedPictureIndex) Then
                Continue For
            End If
            If i = 0 Then
                If Me.pastedIndices.Contains(itemIndex) Then
                    Me.highlightLine.Left = Me.previewPicture(0).Left
                    Me.highlightLine.Visible = True
                    Me.backingItems(itemIndex).Checked = True
                    Me.previewLabel(0).Font = Fonts.Bold
                    Me.selectedPictureIndices(itemIndex) = 0
                Else
                    Me.highlightLine.Visible = False
                    Me.backingItems(itemIndex).Checked = False
                    Me.selectedPictureIndices(itemIndex) = -1
                End If
                Continue For
            End If
            ' Choosing a provider picture marks the panel dirty so that closing offers to save.
            Me.highlightLine.Left = Me.previewPicture(i).Left
            Me.highlightLine.Visible = True
            Me.previewLabel(i).Font = Fonts.Bold
            Me.isDirty = True
            Me.backingItems(itemIndex).Checked = True
            Me.selectedPictureIndices(itemIndex) = i
        Next i
        Me.fileList.Refresh()
    End Sub

    ''' <summary>
    ''' A picture pasted into column 0 is written to the temp folder as "&lt;local name&gt;_0.dat"
    ''' and selected; any failure is swallowed, leaving the current choice unchanged.
    ''' </summary>
    Private Sub picture_PictureChanging(ByVal sender As Object, ByVal e As Controls.PictureChangingEventArgs)
        Try
            Dim itemIndex As Integer = Me.fileList.SelectedIndex
            Dim dataFile As Url = FileLocation.BuildUrl(Me.tempArtworkPath, FileLocation.GetLocalFilename(Me.backingItems(itemIndex).Name) & "_0.dat")
            ImagingHelper.Save(e.SourceArtwork.ImageData, dataFile)
            FileLocation.RecordTempUrl(dataFile)
            Me.pastedIndices.Add(itemIndex)
            Me.previewLabel(0).Text = Localisation.GetTranslation("ArtA.msg.pastpic", "pasted picture")

            Me.SelectPicture(0)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Supplies the column label as the title when the full-size picture is opened.
    ''' </summary>
    Private Sub picture_OriginalPictureRequested(ByVal sender As Object, ByRef picture As Media.Picture, ByRef title As String)
        Dim pictureBox As Controls.PictureBox = CType(sender, Controls.PictureBox)
        title = Me.previewLabel(CInt(pictureBox.Tag)).Text
        picture = pictureBox.Picture
    End Sub

    ''' <summary>
    ''' Artist searches quote the artist name; album searches quote the album and album artist of
    ''' the first file, and the search is skipped if the row has no album entry.
    ''' </summary>
    Private Sub picture_GoogleSearch(ByVal sender As Object, ByVal e As EventArgs)
        If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
            MusicBee.Net.WebClient.OpenLink(CType("http://www.google.com/search?q=""" & Uri.EscapeDataString(Me.backingItems(Me.fileList.SelectedIndex).Name) & """&btnG=Search&gbv=1&tbm=isch", Url), False)
            Return
        End If
        Dim albumFileList As List(Of Media.MediaFile) = Nothing
        If Not Me.albumFiles.TryGetValue(Me.backingItems(Me.fileList.SelectedIndex).Name, albumFileList) Then
            Return
        End If
        Dim file As Media.MediaFile = albumFileList.Item(0)
        MusicBee.Net.WebClient.OpenLink(CType("http://www.google.com/search?q=""" & Uri.EscapeDataString(file(Media.TagCode.Album)) & """+""" & Uri.EscapeDataString(file(Media.TagCode.AlbumArtist)) & """&btnG=Search&gbv=1&tbm=isch", Url), False)
    End Sub

    ''' <summary>
    ''' In the soundtrack flow, closing still persists any typed movie mappings and updates the
    ''' status text before the panel closes with Cancel.
    ''' </summary>
    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Me.task IsNot Nothing Then
            Me.task.AbortWithDialog()
        End If
        If Me.DownloadCategory = ArtworkDownloadCategory.MovieBackdrop Then
            Me.SaveTitleToMovieMapping()
            If Me.TotalImagesSaved > 0 Then
                Me.SetSoundtracksUpdateCount(Me.TotalImagesSaved, Me.totalCheckedItems)
            End If
        End If
        Me.OnPanelClosing(DialogResult.Cancel)
    End Sub

    ''' <summary>
    ''' Hides the dialog, counts the rows that have both a chosen picture and a check so progress
    ''' can show "n of m", then saves each one, ignoring failures for single rows.
    ''' </summary>
    Private Sub saveAllButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.isDirty = False
        Me.parentDialog.Visible = False
        MusicBeeApplication.ActiveWindow.Activate()
        Me.AbortPreviewDownloader()
        Dim totalUpdated As Integer = 0
        For i As Integer = 0 To Me.backingItems.Length - 1
            If Me.selectedPictureIndices(i) <> -1 AndAlso Me.backingItems(i).Checked Then
                totalUpdated += 1
            End If
        Next
        Dim completedCount As Integer = 0
        Me.TotalImagesSaved = 0
        For i As Integer = 0 To Me.fileList.ItemCount - 1
            If Me.selectedPictureIndices(i) = -1 OrElse Not Me.backingItems(i).Checked Then
                Continue For
            End If
            Try
                completedCount += 1
                MusicBeeMain.SetStatusActivityText(String.Format(Localisation.GetTranslation("ArtA.msg.Proc0of1", "Processing {0} of {1}..."), completedCount, totalUpdated))
                If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                    Me.SaveArtistThumb(i)
                Else
                    Me.SaveAlbumPicture(i)
                End If
            Catch
            End Try
        Next i

        If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
            ' Rows searched late in preview are added to the checked count passed as the total.
            Me.SetArtistUpdateCount(Me.TotalImagesSaved, Me.totalCheckedItems + Me.lateDownloadedIndices.Count)
        Else
            Me.SetAlbumCoversUpdateCount(Me.TotalImagesSaved, Me.totalCheckedItems + Me.lateDownloadedIndices.Count)
        End If
        Me.OnPanelClosing(DialogResult.OK)
    End Sub

    Private Sub SetArtistUpdateCount(ByVal count As Integer, ByVal total As Integer)
        MusicBeeMain.StatusActivityText = StringHelper.GetCountPrompt(ItemType.ArtistUpdated, count)
    End Sub

    Private Sub SetAlbumCoversUpdateCount(ByVal count As Integer, ByVal total As Integer)
        MusicBeeMain.StatusActivityText = StringHelper.GetCountPrompt(ItemType.AlbumCoverUpdated, count)
    End Sub

    Private Sub SetSoundtracksUpdateCount(ByVal count As Integer, ByVal total As Integer)
        MusicBeeMain.StatusActivityText = ""
    End Sub

    ''' <summary>
    ''' Plays three roles: the first click lays out the panel and starts the search; in movie edit
    ''' mode it saves the mappings and searches the checked unmatched titles again; when it reads
    ''' Save, it saves the previews and closes.
    ''' </summary>
    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Cursor = Cursors.WaitCursor
        Me.closeButton.Cursor = Cursors.Default
        Me.actionButton.Enabled = False
        Me.isDirty = False
        Me.selectAllCheck.Visible = False
        If Me.movieEditBox.Visible Then
            Me.SaveMovieName()
            Me.movieEditBox.Visible = False
        End If
        Me.movieNameIndex = 0
        Settings.DialogWindowConfiguration.ArtworkDownloader.Category = CInt(Me.DownloadCategory)
        Me.SetArtistTypes()
        Settings.DialogWindowConfiguration.ArtworkDownloader.Preview = Me.previewPictures.Checked
        ' Preview applies only to artist and album runs; soundtrack runs always save directly.
        Me.isPreviewMode = (Me.DownloadCategory <> ArtworkDownloadCategory.MovieBackdrop AndAlso Me.previewPictures.Checked)
        Me.unmatchedItems.Clear()
        ' includeItems is rebuilt from the current checks on every click; in movie edit mode
        ' backingItems is the unmatched list, so only those rows are searched again.
        ReDim Me.includeItems(Me.backingItems.Length - 1)

        ' initialize working variables
        Dim firstIncludedItemIndex As Integer = -1
        Dim checkedItemCount As Integer = 0
        For i As Integer = 0 To Me.backingItems.Length - 1
            If Me.backingItems(i).Checked Then
                If firstIncludedItemIndex = -1 Then
                    firstIncludedItemIndex = i
                End If
                checkedItemCount += 1
                Me.includeItems(i) = True
            End If
        Next

        ' execute
        If Me.firstIteration Then
            Me.firstIteration = False
            Me.findArtistPictures.Enabled = False
            Me.includeArtists.Enabled = False
            Me.includeAlbumArtists.Enabled = False
            Me.includeComposers.Enabled = False
            Me.findAlbumCovers.Enabled = False
            Me.findSoundTracks.Enabled = False
            Me.findSoundtracksOnly.Enabled = False
            Me.previewPictures.Enabled = False
            ' All choices start at -1 and every link slot starts as Nothing, so preview code can
            ' tell which rows have not been searched yet.
            If Me.DownloadCategory <> ArtworkDownloadCategory.MovieBackdrop Then
                ReDim Me.selectedPictureIndices(Me.fileList.ItemCount - 1)
                For i As Integer = 0 To Me.selectedPictureIndices.Length - 1
                    Me.selectedPictureIndices(i) = -1
                Next i
                ReDim Me.downloadLinks(Me.fileList.ItemCount - 1)
            End If
            Me.totalCheckedItems = checkedItemCount
            Me.TotalImagesSaved = 0
            If Me.isPreviewMode Then
                If Not Win32.NativeIO.Directory.Exists(Me.tempArtworkPath) Then
                    Win32.NativeIO.Directory.Create(Me.tempArtworkPath, True)
                End If
                ' Every row starts unchecked in preview; a row is checked again when a provider
                ' picture is auto-selected and shown, or when the user picks one.
                For i As Integer = 0 To Me.backingItems.Length - 1
                    Me.backingItems(i).Checked = False
                Next
                Dim previewItemCount As Integer
                Dim imageBoxWidth As Integer
                Dim sourceProviders As New List(Of Media.WebHost)
                ' Artists get three columns (current plus two hosts). Albums get six: the
                ' configured providers first, then hosts from a fixed list until there are five.
                ' For example, providers LastFm and GoogleArtwork become LastFm, GoogleArtwork,
                ' FanArt, ItunesArtwork, GraceNote.
                If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                    previewItemCount = 3
                    imageBoxWidth = Display.GetDpiScaledWidth(150)
                Else
                    previewItemCount = 6
                    imageBoxWidth = Display.DpiScaledPx(120)
                    sourceProviders.AddRange(Settings.TaggingSettings.Artwork.Providers)
                    For Each provider As Media.WebHost In {Media.WebHost.FanArt, Media.WebHost.ItunesArtwork, Media.WebHost.LastFm, Media.WebHost.GoogleArtwork, Media.WebHost.GraceNote}
                        If sourceProviders.Count >= 5 Then ' only show 5 providers (6 incl. current picture)
                            Exit For
                        End If
                        If Not sourceProviders.Contains(provider) Then
                            sourceProviders.Add(provider)
                        End If
                    Next
                End If
                ReDim Me.previewPicture(previewItemCount - 1)
                ReDim Me.previewLabel(previewItemCount - 1)
                ReDim Me.previewSizeLabel(previewItemCount - 1)
                ReDim Me.previewDownloader(previewItemCount - 1)
                Me.highlightLine.Bounds = New Rectangle(0, Display.DpiScaledPx(4), imageBoxWidth, Display.DpiScaledPx(4))
                ' Spare width is spread over previewItemCount+1 gaps, each taking its share of
                ' what is left. For example, with width 600 and three 150-pixel boxes, extend is
                ' 150 and the gaps are 37, 37, 38, leaving 38 on the right.
                Dim extend As Integer = Me.fileList.Width - previewItemCount * imageBoxWidth
                Dim xPos As Integer = 0
                For i As Integer = 0 To previewItemCount - 1
                    Dim gap As Integer = extend \ (previewItemCount + 1 - i)
                    Dim label As Controls.Label = New Controls.Label
                    label.AutoSize = False
                    label.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
                    label.Bounds = New Rectangle(xPos + gap, Display.DpiScaledPx(8), imageBoxWidth, Display.DefaultFontHeight + Display.DpiScaledPx(2))
                    If i = 0 Then
                        label.Text = Localisation.GetTranslation("ArtA.msg.currpic", "current picture")
                    Else
                        If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                            ' Artist column labels follow the same order as artistHosts: fanart
                            ' first, then last.fm.
                            Select Case i - 1
                                Case 0 : label.Text = "fanart.tv"
                                Case 1 : label.Text = "last.fm"
                            End Select
                        Else
                            Select Case sourceProviders(i - 1)
                                Case Media.WebHost.FanArt : label.Text = "fanart.tv"
                                Case Media.WebHost.ItunesArtwork : label.Text = "itunes store"
                                Case Media.WebHost.LastFm : label.Text = "last.fm"
                                Case Media.WebHost.GoogleArtwork : label.Text = "google"
                                Case Media.WebHost.GraceNote : label.Text = "gracenote"
                            End Select
                        End If
                    End If
                    label.TextAlign = ContentAlignment.MiddleCenter
                    label.Tag = i
                    label.Initialise()
                    AddHandler label.Click, AddressOf Me.picture_Click
                    Me.previewLabel(i) = label
                    Dim imageBox As New Controls.PictureBox
                    imageBox.TextAlign = ContentAlignment.MiddleCenter
                    imageBox.AllowShowFullPicture = True
                    imageBox.AllowDrop = True
                    imageBox.Bounds = New Rectangle(xPos + gap, Display.DefaultFontHeight + Display.DpiScaledPx(12), imageBoxWidth, imageBoxWidth)
                    If i = 0 Then
                        Dim contextMenu As New Controls.PictureBoxContextMenu(imageBox, Nothing, Nothing, Nothing)
                        contextMenu.AddMenuItem(New Controls.CustomToolStripMenuItem("Google Search", AddressOf Me.picture_GoogleSearch))
                        imageBox.ContextMenuStrip = contextMenu
                        imageBox.Text = Localisation.GetTranslation("ArtA.msg.selapic", "select a picture or right click to paste a picture")
                    Else
                        imageBox.Text = Localisation.GetTranslation("aTag.msg.searching...", "searching...")
                        ' Album columns past the configured providers are never searched, so they
                        ' are labelled as disabled.
                        If Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover AndAlso i > Settings.TaggingSettings.Artwork.Providers.Count Then
                            imageBox.Text = Localisation.GetTranslation("Art.msg.diinpr", "disabled in preferences")
                        End If
                    End If
                    imageBox.Tag = i
                    imageBox.Initialise()
                    AddHandler imageBox.Click, AddressOf Me.picture_Click
                    AddHandler imageBox.OriginalPictureRequested, AddressOf Me.picture_OriginalPictureRequested
                    ' Only column 0 accepts a pasted picture.
                    If i = 0 Then
                        AddHandler imageBox.PictureChanging, AddressOf Me.picture_PictureChanging
                    End If
                    Me.previewPicture(i) = imageBox
                    Dim sizeLabel As New Controls.Label
                    sizeLabel.AutoSize = False
                    sizeLabel.Font = Fonts.Small
                    sizeLabel.Bounds = New Rectangle(xPos + gap, imageBox.Bottom + 1, imageBoxWidth, Display.SmallFontHeight + Display.DpiScaledPx(2))
                    sizeLabel.TextAlign = ContentAlignment.MiddleCenter
                    sizeLabel.Initialise()
                    Me.previewSizeLabel(i) = sizeLabel
                    xPos += gap + imageBoxWidth
                    extend -= gap
                Next i
                ' The dialog and buttons grow by the box height plus 70 scaled pixels to make room
                ' for the picture strip under the list.
                Dim imageBoxHeight As Integer = imageBoxWidth + Display.DpiScaledPx(70)
                Me.artworkSelectorPanel.Controls.AddRange(Me.previewSizeLabel)
                Me.artworkSelectorPanel.Controls.AddRange(Me.previewLabel)
                Me.artworkSelectorPanel.Controls.AddRange(Me.previewPicture)
                Me.previewPictures.Visible = False
                Me.parentDialog.Height += imageBoxHeight
                Me.closeButton.Top += imageBoxHeight
                Me.saveAllButton.Top += imageBoxHeight
                Me.actionButton.Top += imageBoxHeight
                Me.actionButton.Text = Localisation.SaveValue
                Me.saveAllButton.Visible = True
                Me.previewInfo.Visible = True
                Me.fileList.Top += Display.DpiScaledPx(40)
                Me.fileList.FitHeight(6)
                Me.artworkSelectorPanel.Bounds = New Rectangle(Me.fileList.Left, Me.fileList.Bottom - 1, Me.fileList.Width, imageBoxHeight - Display.DpiScaledPx(20))
                Me.artworkSelectorPanel.Visible = True
                Me.artworkSelectorPanel.BringToFront()
                Me.fileList.SelectionMode = SelectionMode.One
                Me.fileList.Focus()
                ' Selecting a row raises SelectedIndexChanged, which shows the preview strip for
                ' the first checked row, or for row 0 if none is checked.
                Me.fileList.SelectedIndex = If(firstIncludedItemIndex = -1, 0, firstIncludedItemIndex)
                Me.fileList.Refresh()
                Me.parentDialog.Invalidate()
                Me.Cursor = Cursors.Default
            End If
        Else
            If Me.isMovieEditMode Then
                Me.SaveTitleToMovieMapping()
            ElseIf Me.actionButton.Text = Localisation.SaveValue Then
                Me.Cursor = Cursors.WaitCursor
                If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                    Me.SavePreviewedArtistThumbs()
                ElseIf Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover Then
                    Me.SavePreviewedAlbumCovers()
                End If
                Me.OnPanelClosing(DialogResult.OK)
                Return
            End If
        End If

        ' Direct-save runs hide the dialog and report progress through the main window status
        ' instead.
        If Not (Me.isPreviewMode OrElse Me.isMovieEditMode) Then
            Me.parentDialog.Visible = False
            MusicBeeApplication.ActiveWindow.Activate()
        End If
        Me.IsActive = True
        ' OnRetrieveCompleted runs when the queued ExecuteRetrieveImages finishes or is aborted.
        Me.task = TaskManager.CreateTaskThread(Me.parentDialog, AddressOf OnRetrieveCompleted)
        Me.task.Enqueue(AddressOf Me.ExecuteRetrieveImages, Nothing)
    End Sub

    ''' <summary>
    ''' Runs on the task thread over the rows marked in includeItems. Failures on a single row are
    ''' swallowed so the rest continue, an abort returns without logging, and any other error is
    ''' logged against the task.
    ''' </summary>
    Private Sub ExecuteRetrieveImages(ByVal parameters As Object)
        Dim taskParams As TaskManager.TaskParameters = CType(parameters, TaskManager.TaskParameters)
        Dim taskLogIndex As Integer = taskParams.Task.LogNewTaskItem("")

        Try
            Dim completedCount As Integer = 0
            For itemIndex As Integer = 0 To Me.backingItems.Length - 1
                If Not Me.includeItems(itemIndex) Then
                    Continue For
                End If
                Try
                    completedCount += 1
                    Me.task.SetStatusMessage(String.Format(Localisation.GetTranslation("Main.msg.Proc0of1", "Processing... {0} of {1}"), completedCount, Me.totalCheckedItems))
                    ' The list scrolls to the current row only for direct-save or soundtrack runs;
                    ' in preview mode the user's selection stays put.
                    Me.ShowMessage(itemIndex, Localisation.GetTranslation("tTag.msg.Searching...", "Searching..."), Me.DownloadCategory = ArtworkDownloadCategory.MovieBackdrop OrElse Not Me.isPreviewMode)
                    Me.ExecuteRetrieveItem(itemIndex, True)
                Catch
                End Try
            Next

            taskParams.Task.LogTaskStatus(taskLogIndex, TaskManager.TaskItemStatus.Completed, True)
        Catch ex As ThreadAbortException
            Return

        Catch ex As Exception
            ErrorHandler.LogError(ex)
            taskParams.Task.LogTaskException(taskLogIndex, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on its own background thread for a row the user selected in preview before it was
    ''' searched. It fetches links without a status message, then redraws the strip on the UI thread
    ''' only if that row is still selected.
    ''' </summary>
    Private Sub ExecuteRetrievePreviewItem(ByVal parameters As Object)
        Dim itemIndex As Integer = CInt(parameters)
        Try
            If Not Me.lateDownloadedIndices.Contains(itemIndex) Then
                Return
            End If
            Me.ExecuteRetrieveItem(itemIndex, False)
            MusicBeeApplication.Invoke(DirectCast(
                Sub()
                    If (itemIndex <> Me.fileList.SelectedIndex) Then
                        Return
                    End If
                    Me.ShowPreviewResults(itemIndex)
                End Sub, System.Windows.Forms.MethodInvoker))
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' For artists and albums it fetches the candidate links and auto-selects the first usable one,
    ''' then either reports a count (preview) or downloads and saves it. For soundtracks it resolves
    ''' a movie code, saves the first picture found and records the row as matched or unmatched.
    ''' </summary>
    Private Sub ExecuteRetrieveItem(ByVal itemIndex As Integer, ByVal allowShowMessage As Boolean)
        Dim downloadInfo As DownloadInformation = Me.backingItems(itemIndex)
        Select Case Me.DownloadCategory
            Case ArtworkDownloadCategory.ArtistThumb, ArtworkDownloadCategory.AlbumCover
                Dim links() As KeyValuePair(Of Media.WebHost, Url)
                If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                    links = Media.WebServices.ArtistProfileQuery.GetArtistThumbPictureUrls(downloadInfo.Name)
                Else
                    Dim albumFileList As List(Of Media.MediaFile) = Nothing
                    ' An album row with no file entry yields an empty link array, which is
                    ' reported as no match.
                    If Not Me.albumFiles.TryGetValue(downloadInfo.Name, albumFileList) Then
                        links = New KeyValuePair(Of Media.WebHost, Url)() {}
                    Else
                        Dim file As Media.MediaFile = albumFileList.Item(0)
                        links = Media.WebServices.ArtworkQuery.GetArtworkUrls(file(Media.TagCode.AlbumArtist), file(Media.TagCode.Album), Nothing, False)
                    End If
                End If
                Dim hasExisting As Boolean
                If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                    ' Any existing picture, including a cached one in preview mode, stops a
                    ' download from being auto-selected over it.
                    hasExisting = Media.ArtistManager.ThumbCache.IsUserPictureSaved(downloadInfo.Name) OrElse (Me.isPreviewMode AndAlso Media.ArtistManager.ThumbCache.PictureExists(downloadInfo.Name))
                ElseIf Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover Then
                    Dim albumFileList As List(Of Media.MediaFile) = Nothing
                    hasExisting = Me.albumFiles.TryGetValue(downloadInfo.Name, albumFileList) AndAlso Media.AlbumArtworkManager.LocalArtworkExists(albumFileList.Item(0))
                End If
                Dim availableCount As Integer = 0
                ' The lock keeps ShowPreviewResults from reading the links and the chosen column
                ' half-written.
                SyncLock Me.downloadLinks
                    Me.downloadLinks(itemIndex) = links
                    For i As Integer = 0 To links.Length - 1
                        If links(i).Value.IsEmpty Then
                            Continue For
                        End If
                        availableCount += 1
                        ' The first non-empty link becomes column i+1 when there is no existing
                        ' picture; for example, links [empty, url] give a chosen column of 2.
                        If availableCount = 1 AndAlso Not hasExisting Then
                            Me.selectedPictureIndices(itemIndex) = i + 1
                        End If
                    Next i
                End SyncLock
                ' Late preview searches stop here; their caller redraws the strip itself.
                If Not allowShowMessage Then
                    Return
                End If

                If Me.isPreviewMode Then
                    Me.ShowMessage(itemIndex, If(availableCount = 0, Localisation.NoMatch, StringHelper.GetCountPrompt(ItemType.Item, availableCount)), False)
                    Return
                End If

                ' if not a preview - save directly

                If Me.selectedPictureIndices(itemIndex) <> -1 Then
                    Try
                        Dim selectedPictureIndex As Integer = Me.selectedPictureIndices(itemIndex) - 1
                        ' The temp file name ends with the host number of the chosen link, and the
                        ' save methods look for a file named the same way.
                        Dim dataFile As Url = FileLocation.BuildUrl(Me.tempArtworkPath, FileLocation.GetLocalFilename(downloadInfo.Name) & "_" & CInt(Me.downloadLinks(itemIndex)(selectedPictureIndex).Key) & ".dat")

                        If Not Win32.NativeIO.File.Exists(dataFile) Then
                            Dim picData As BufferedData = Media.DownloadManager.DownloadData(Me.downloadLinks(itemIndex)(selectedPictureIndex).Value)
                            If picData.HasValue Then
                                ImagingHelper.Save(picData, dataFile)
                                FileLocation.RecordTempUrl(dataFile)
                            End If
                        End If

                        If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                            Me.SaveArtistThumb(itemIndex)
                        Else
                            Me.SaveAlbumPicture(itemIndex)
                        End If
                    Catch
                        ' Any failure while downloading or saving makes the row report no match.
                        availableCount = 0
                    End Try
                End If

                Me.ShowMessage(itemIndex, If(availableCount = 0, Localisation.NoMatch, Localisation.GetTranslation("Org.msg.Done", "Done")), True)

            Case ArtworkDownloadCategory.MovieBackdrop
                ' A typed movie name replaces the album-based name for the search.
                Dim artworkName As String = If(downloadInfo.OverrideName Is Nothing, downloadInfo.Name, downloadInfo.OverrideName)
                Dim code() As String
                ' A stored code is reused unless it is "null"; it is passed as a two-slot array
                ' whose second slot stays Nothing.
                If Not String.IsNullOrEmpty(downloadInfo.Code) AndAlso downloadInfo.Code <> "null" Then
                    code = New String(1) {}
                    code(0) = downloadInfo.Code
                Else
                    code = Media.WebServices.TheMovieDb.GetMovieCodes(artworkName)
                End If
                Dim links As List(Of Url) = Nothing
                Dim picCount As Integer = 0

                ' With no codes, "null" is stored and no links are fetched; with an empty first
                ' code, "null" is stored but a search by name still runs; otherwise the first code
                ' is kept.
                If code Is Nothing Then
                    downloadInfo.Code = "null"
                ElseIf String.IsNullOrEmpty(code(0)) Then
                    downloadInfo.Code = "null"
                    links = Media.WebServices.SoundTrackQuery.GetSoundTrackPictureUrls(artworkName, code)
                Else
                    downloadInfo.Code = code(0)
                    links = Media.WebServices.SoundTrackQuery.GetSoundTrackPictureUrls(artworkName, code)
                End If

                If links IsNot Nothing AndAlso links.Count > 0 Then
                    Try
                        ' With movie artwork download turned off, nothing is saved, but the row
                        ' still counts as matched.
                        If Not Settings.TaggingSettings.Artwork.DisableMovieArtworkDownload Then
                            Media.SoundtrackPictureManager.SaveUserPicture(downloadInfo.Name, Media.DownloadManager.DownloadData(links(0)))
                        End If
                        picCount += 1
                    Catch
                    End Try
                End If
                ' Unmatched rows are unchecked and collected for the edit mode that
                ' OnRetrieveCompleted opens.
                If picCount = 0 Then
                    downloadInfo.Checked = False
                    Me.unmatchedItems.Add(downloadInfo)
                    Me.ShowMessage(itemIndex, Localisation.NoMatch, False)
                Else
                    Me.TotalImagesSaved += 1
                    Me.ShowMessage(itemIndex, Localisation.GetTranslation("ArtA.msg.Matched", "Matched"), False)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs when the task ends: it flashes the taskbar if the dialog is not in front. Preview runs
    ''' re-enable the buttons and stay open; soundtrack runs with unmatched titles switch to the
    ''' movie editor; all other runs report counts and close.
    ''' </summary>
    Private Sub OnRetrieveCompleted(ByVal sender As TaskManager.TaskThread, ByVal normalCompletion As Boolean)
        Me.IsActive = False
        If Win32.GetForegroundWindow() <> Me.parentDialog.Handle Then
            Win32.FlashTaskBar(MusicBeeApplication.ActiveWindow.Handle)
        End If
        If Me.isPreviewMode Then
            Me.saveAllButton.Enabled = True
            Me.actionButton.Enabled = True
            Return
        End If
        If Me.DownloadCategory = ArtworkDownloadCategory.MovieBackdrop Then
            Me.SaveTitleToMovieMapping()
            Me.Cursor = Cursors.Default
            ' When every title matched, the panel closes as soon as the mappings are saved.
            If Me.unmatchedItems.Count = 0 Then
                Me.SetSoundtracksUpdateCount(Me.TotalImagesSaved, Me.totalCheckedItems)
                Me.OnPanelClosing(DialogResult.OK)
                Return
            End If
            Me.actionButton.Enabled = True
            Me.fileList.Clear()
            Me.fileList.TopIndex = 0
            ' The list is moved and the button text changed only the first time edit mode opens,
            ' so repeat runs do not shift the list again.
            If Not Me.isMovieEditMode Then
                Me.closeButton.Text = Localisation.CloseValue
                Me.actionButton.Text = Localisation.GetTranslation("Main.menu.ReSe", "Redo Search")
                Me.missingTitlesInfo.Visible = True
                Me.fileList.Top += 40
                Me.fileList.FitHeight(6)
                Me.fileList.Invalidate()
            End If
            ' The unmatched rows become the new list, and the collection is cleared so the next
            ' run can fill it afresh.
            Me.backingItems = Me.unmatchedItems.ToArray()
            Me.unmatchedItems.Clear()
            Me.fileList.AddItems(Me.backingItems.Length)
            Me.fileList.InvalidateGrid()
            Me.SetMovieNameToIndex(0)
            Me.movieEditBox.Visible = True
            Me.movieEditBox.BringToFront()
            Me.movieEditBox.Select()
            Me.isMovieEditMode = True
            Me.parentDialog.Visible = True
            Return
        End If
        If Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
            Me.SetArtistUpdateCount(Me.TotalImagesSaved, Me.totalCheckedItems)
        ElseIf Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover Then
            Me.SetAlbumCoversUpdateCount(Me.TotalImagesSaved, Me.totalCheckedItems)
        End If
        Me.OnPanelClosing(DialogResult.OK)
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through MusicBeeApplication.Invoke. Every message sets status
    ''' Processing so the status column shows the text; if the row is selected in preview, the strip
    ''' is redrawn too.
    ''' </summary>
    Private Sub ShowMessage(ByVal index As Integer, ByVal message As String, ByVal ensureVisible As Boolean)
        MusicBeeApplication.Invoke(DirectCast(
            Sub()
                If ensureVisible Then
                    Me.fileList.EnsureVisible(index)
                End If
                Me.backingItems(index).Status = DownloadStatus.Processing
                Me.backingItems(index).Message = message
                Me.fileList.InvalidateGridItem(index)
                If Me.isPreviewMode AndAlso index = Me.fileList.SelectedIndex Then
                    Me.ShowPreviewResults(index)
                End If
            End Sub, System.Windows.Forms.MethodInvoker))

    End Sub

    ''' <summary>
    ''' Any running preview threads are aborted first, since they write into the same picture
    ''' columns for whichever row they started on.
    ''' </summary>
    Private Sub ShowPreviewResults(ByVal fileIndex As Integer)
        Me.AbortPreviewDownloader()
        Dim links() As KeyValuePair(Of Media.WebHost, Url)
        Dim selectedPictureIndex As Integer
        SyncLock Me.downloadLinks
            links = Me.downloadLinks(fileIndex)
            selectedPictureIndex = Me.selectedPictureIndices(fileIndex)
        End SyncLock
        ' A row with a chosen provider picture is checked as soon as it is shown.
        If (selectedPictureIndex > 0) Then
            Me.backingItems(fileIndex).Checked = True
            Me.fileList.InvalidateGrid()
        End If

        Dim fileInfo As DownloadInformation = Me.backingItems(fileIndex)

        Me.highlightLine.Visible = False

        ' Show current picture
        Me.previewLabel(0).Text = If(Me.pastedIndices.Contains(fileIndex), Localisation.GetTranslation("ArtA.msg.pastpic", "pasted picture"), Localisation.GetTranslation("ArtA.msg.currpic", "current picture"))

        For i As Integer = 0 To Me.previewPicture.Length - 1
            Me.previewLabel(i).Font = Fonts.Default
            Me.previewPicture(i).Clear()
            Me.previewSizeLabel(i).Text = ""
        Next i

        ' An unsearched row shows "searching..." when checked and blanks when unchecked; an
        ' unchecked row is searched once in the background and added to lateDownloadedIndices.
        If links Is Nothing Then
            For i As Integer = 1 To Me.previewPicture.Length - 1
                If Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover AndAlso i > Settings.TaggingSettings.Artwork.Providers.Count Then
                    Exit For
                End If
                Me.previewPicture(i).Text = If(Not Me.backingItems(fileIndex).Checked, "", Localisation.GetTranslation("aTag.msg.searching...", "searching..."))
            Next i
            If Not Me.backingItems(fileIndex).Checked AndAlso Not Me.lateDownloadedIndices.Contains(fileIndex) Then
                Me.lateDownloadedIndices.Add(fileIndex)
                Dim downloader As New Thread(AddressOf Me.ExecuteRetrievePreviewItem)
                downloader.IsBackground = True
                downloader.Start(fileIndex)
            End If
        Else
            ' Each provider column gets either "no match" or its own download thread; album
            ' columns past the configured providers are left alone.
            For i As Integer = 1 To Me.previewPicture.Length - 1
                Dim providerIndex As Integer = i - 1
                If Me.DownloadCategory = ArtworkDownloadCategory.AlbumCover AndAlso i > Settings.TaggingSettings.Artwork.Providers.Count Then
                    Exit For
                End If
                If links(providerIndex).Value.IsEmpty Then
                    Me.previewPicture(i).Text = Localisation.GetTranslation("Art.msg.noma", "no match")
                    Continue For
                End If
                If i = selectedPictureIndex Then
                    Me.highlightLine.Left = Me.previewPicture(i).Left
                    Me.highlightLine.Visible = True
                    Me.previewLabel(i).Font = Fonts.Bold
                End If
                Me.previewPicture(i).Text = Localisation.GetTranslation("Main.msg.downloadin", "downloading...")
                ' The thread slot is the column minus one, which is how AbortPreviewDownloader
                ' finds it.
                Me.previewDownloader(providerIndex) = New Thread(AddressOf Me.RetrievePreviewPicture)
                Me.previewDownloader(providerIndex).IsBackground = True
                Me.previewDownloader(providerIndex).Start(New Object() {fileInfo, i, links(providerIndex)})
            Next i
        End If
        If selectedPictureIndex = 0 Then
            Me.highlightLine.Left = Me.previewPicture(0).Left
            Me.highlightLine.Visible = True
            Me.previewLabel(0).Font = Fonts.Bold
        End If
        ' Column 0 shows the pasted temp file if there is one; otherwise the artist's user or
        ' cached picture, or the primary picture of the album's first file.
        Dim picData As BufferedData
        Try
            If Me.pastedIndices.Contains(fileIndex) Then
                picData = ImagingHelper.GetData(FileLocation.BuildUrl(Me.tempArtworkPath, FileLocation.GetLocalFilename(fileInfo.Name) & "_0.dat"))

            ElseIf Me.DownloadCategory = ArtworkDownloadCategory.ArtistThumb Then
                Dim currentPictureLocation As Url = Url.Empty
                If Media.ArtistManager.ThumbCache.IsUserPictureSaved(fileInfo.Name) Then
                    currentPictureLocation = Media.ArtistManager.ThumbCache.GetUserPictureUrl(fileInfo.Name)
                ElseIf Media.ArtistManager.ThumbCache.PictureExists(fileInfo.Name) Then
                    currentPictureLocation = Media.ArtistManager.ThumbCache.GetPictureUrl(fileInfo.Name)
                End If
                picData = If(currentPictureLocation.IsEmpty, New BufferedData, ImagingHelper.GetData(currentPictureLocation))

            Else
                Dim albumFileList As List(Of Media.MediaFile) = Nothing
                If Me.albumFiles.TryGetValue(fileInfo.Name, albumFileList) Then
                    Dim pic As Media.Picture = Media.AlbumArtworkManager.FindPrimaryPicture(albumFileList.Item(0), True)
                    If pic IsNot Nothing Then
                        picData = pic.Data
                    End If
                End If
            End If
            If picData.HasValue Then
                Me.previewPicture(0).Load(picData)
                Dim imgSize As Size = ImagingHelper.GetImageSize(picData, True)
                Me.previewSizeLabel(0).Text = imgSize.Width & " x " & imgSize.Height
            End If
        Catch
            picData = New BufferedData
        End Try

        ' With no current picture, column 0 reverts to the hint text for selecting or pasting a
        ' picture.
        If picData.IsNothing Then
            Me.previewPicture(0).Text = Localisation.GetTranslation("ArtA.msg.selapic", "select a picture or right click to paste a picture")
            Me.previewPicture(0).Clear()
            Me.previewPicture(0).Invalidate()
            Me.previewSizeLabel(0).Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Background thread for one preview column: it reads the cached temp file, or downloads and
    ''' caches the picture, then fills the column on the UI thread. The index passed in is the
    ''' column, not the list row, and any error shows "no match".
    ''' </summary>
    Private Sub RetrievePreviewPicture(ByVal parameters As Object)
        Dim paramObjects() As Object = CType(parameters, Object())
        Dim itemInfo As DownloadInformation = CType(paramObjects(0), DownloadInformation)
        Dim itemIndex As Integer = CInt(paramObjects(1))
        Dim pictureInfo As KeyValuePair(Of Media.WebHost, Url) = CType(paramObjects(2), KeyValuePair(Of Media.WebHost, Url))

        Try
            Dim picData As BufferedData
            Dim dataFile As Url = FileLocation.BuildUrl(Me.tempArtworkPath, FileLocation.GetLocalFilename(itemInfo.Name) & "_" & CInt(pictureInfo.Key) & ".dat")
            Try
                If Not Win32.NativeIO.File.Exists(dataFile) Then
                    picData = Media.DownloadManager.DownloadData(pictureInfo.Value)
                    If picData.HasValue Then
                        ImagingHelper.Save(picData, dataFile)
                        FileLocation.RecordTempUrl(dataFile)
                    End If
                Else
                    picData = ImagingHelper.GetData(dataFile)
                End If
            Catch
                picData = New BufferedData()
            End Try
            MusicBee.MusicBeeApplication.Invoke(
                DirectCast(Sub()
                               If picData.IsNothing Then
                                   Me.previewSizeLabel(itemIndex).Text = ""
                                   Me.previewPicture(itemIndex).Text = Localisation.GetTranslation("Art.msg.noma", "no match")
                                   Me.previewPicture(itemIndex).Invalidate()
                               Else
                                   Me.previewPicture(itemIndex).Load(picData)
                                   Dim imgSize As Size = ImagingHelper.GetImageSize(picData, True)
                                   Me.previewSizeLabel(itemIndex).Text = imgSize.Width & " x " & imgSize.Height
                               End If
                           End Sub, System.Windows.Forms.MethodInvoker))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Updates the existing mapping for each row, or adds one when the row has a typed movie name
    ''' or a code; the code is copied as is, including "null". The manager then persists the whole
    ''' mapping.
    ''' </summary>
    Private Sub SaveTitleToMovieMapping()
        Dim mapping As Media.SoundTrackMapping
        For i As Integer = 0 To Me.backingItems.Length - 1
            Dim backingItem As DownloadInformation = Me.backingItems(i)
            If Not Me.movieMapping.TryGetValue(backingItem.Name, mapping) Then
                mapping = New Media.SoundTrackMapping
                If Not String.IsNullOrEmpty(backingItem.OverrideName) OrElse Not String.IsNullOrEmpty(backingItem.Code) Then
                    mapping.Title = backingItem.Name
                    Me.movieMapping.Add(mapping.Title, mapping)
                Else
                    Continue For
                End If
            End If
            mapping.ImdbCode = backingItem.Code
            mapping.Movie = backingItem.OverrideName
        Next
        Media.SoundtrackPictureManager.SaveTitleToMovieMapping()
    End Sub

    ''' <summary>
    ''' Saves every row that has both a chosen column and a check, then reports the count against
    ''' checked plus late-searched rows.
    ''' </summary>
    Private Sub SavePreviewedArtistThumbs()
        Me.AbortPreviewDownloader()
        Me.TotalImagesSaved = 0
        For i As Integer = 0 To Me.fileList.ItemCount - 1
            If Me.selectedPictureIndices(i) = -1 OrElse Not Me.backingItems(i).Checked Then
                Continue For
            End If
            Me.SaveArtistThumb(i)
        Next i
        Me.SetArtistUpdateCount(Me.TotalImagesSaved, Me.totalCheckedItems + Me.lateDownloadedIndices.Count)
    End Sub

    ''' <summary>
    ''' Column 0 (index -1 here) uses the pasted temp file. last.fm pictures go to the regular cache
    ''' with size 126 and any user picture is deleted; other hosts are stored as the user picture.
    ''' If no temp file exists, the chosen link is downloaded directly.
    ''' </summary>
    Private Sub SaveArtistThumb(ByVal itemIndex As Integer)
        Try
            Dim artist As String = Me.backingItems(itemIndex).Name
            Dim selectedPictureIndex As Integer = Me.selectedPictureIndices(itemIndex) - 1
            Dim dataFile As Url = FileLocation.BuildUrl(Me.tempArtworkPath, FileLocation.GetLocalFilename(artist) & "_" & CInt(If(selectedPictureIndex = -1, Media.WebHost.None, Me.artistHosts(selectedPictureIndex))) & ".dat")

            If Win32.NativeIO.File.Exists(dataFile) Then
                Dim picData As BufferedData = ImagingHelper.GetData(dataFile)
                If selectedPictureIndex = -1 OrElse Me.artistHosts(selectedPictureIndex) <> Media.WebHost.LastFm Then
                    Media.ArtistManager.ThumbCache.SaveUserPicture(artist, picData)
                Else
                    Media.ArtistManager.ThumbCache.SavePicture(artist, picData, 126)
                    Media.ArtistManager.ThumbCache.DeleteUserPicture(artist)
                End If
            ElseIf selectedPictureIndex >= 0 Then
                If Me.artistHosts(selectedPictureIndex) <> Media.WebHost.LastFm Then
                    Media.ArtistManager.ThumbCache.SaveUserPicture(artist, Media.DownloadManager.DownloadData(Me.downloadLinks(itemIndex)(selectedPictureIndex).Value))
                Else
                    Media.ArtistManager.ThumbCache.SavePicture(artist, Media.DownloadManager.DownloadData(Me.downloadLinks(itemIndex)(selectedPictureIndex).Value), 126)
                End If
            End If
            Me.TotalImagesSaved += 1
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same save pass as for artist thumbs, but for album covers, reporting through the album cover
    ''' status text.
    ''' </summary>
    Private Sub SavePreviewedAlbumCovers()
        Me.AbortPreviewDownloader()
        Me.TotalImagesSaved = 0
        For i As Integer = 0 To Me.fileList.ItemCount - 1
            If Me.selectedPictureIndices(i) = -1 OrElse Not Me.backingItems(i).Checked Then
                Continue For
            End If
            Me.SaveAlbumPicture(i)
        Next i
        Me.SetAlbumCoversUpdateCount(Me.TotalImagesSaved, Me.totalCheckedItems + Me.lateDownloadedIndices.Count)
    End Sub

    ''' <summary>
    ''' The temp file is found by the configured provider at column-1. Artwork is written only when
    ''' that file and the album's files exist and the first file accepts the save settings; it is
    ''' then saved to all of the album's files and their cached properties are refreshed.
    ''' </summary>
    Private Sub SaveAlbumPicture(ByVal itemIndex As Integer)
        Try
            Dim selectedPictureIndex As Integer = Me.selectedPictureIndices(itemIndex) - 1
            Dim albumTitle As String = Me.backingItems(itemIndex).Name
            Dim dataFile As Url = FileLocation.BuildUrl(Me.tempArtworkPath, FileLocation.GetLocalFilename(albumTitle) & "_" & CInt(If(selectedPictureIndex = -1, Media.WebHost.None, Settings.TaggingSettings.Artwork.Providers(selectedPictureIndex))) & ".dat")
            Dim albumFileList As List(Of Media.MediaFile) = Nothing
            If Win32.NativeIO.File.Exists(dataFile) AndAlso Me.albumFiles.TryGetValue(albumTitle, albumFileList) Then
                Dim picture As New Media.Picture(Media.PictureCategory.AlbumCover, ImagingHelper.GetData(dataFile))
                If Media.ArtworkHelper.SetSaveArtworkToInformation(albumFileList.Item(0), picture) Then
                    Media.ArtworkHelper.SaveArtwork(albumFileList, picture, 0, True, False)
                    Media.AlbumArtworkManager.ProperitesCache.RefreshFiles(albumFileList)
                    Me.TotalImagesSaved += 1
                End If
            End If
        Catch
        End Try
    End Sub
End Class
