' A podcast directory browser with three sources, chosen by SourceComboBox index: 0 sends a term
' and genre search to the iTunes search service; 1 filters a locally cached OPML directory of
' categories; 2 sends a signed term search to the Podcast Index service. Searches run on a
' background thread that fills _results and a title-sorted copy, then marshal ShowResults onto the
' UI thread. As result rows paint, DrawResultRow queues their row indices, and a long-lived
' ThumbnailLoop thread drains that queue. Selecting a row fetches feed details and artwork in the
' background for PaintDetails, and subscribing saves or deletes the feed and raises
' SelectionChanged.
Imports System.IO
Imports System.Xml

Partial NotInheritable Class PodcastBrowserForm
    Inherits ThemedUserControl

    ''' <summary>
    ''' Kept private so that callers attach only through Add/RemoveSelectionChangedHandler;
    ''' OnSubscribeClick raises it with the affected feed after a subscribe or an unsubscribe.
    ''' </summary>
    Private Event SelectionChanged As SelectionChangedHandler

    ''' <summary>
    ''' The rcp values of these columns are set again on every fill: _categoryColumn in
    ''' PopulateCategories and _titleColumn in ShowResults, where the title takes whatever width the
    ''' icon column leaves.
    ''' </summary>
    Private ReadOnly _categoryColumn As GridControlBase.ListColumn
    Private ReadOnly _iconColumn As GridControlBase.ListColumn
    Private ReadOnly _titleColumn As GridControlBase.ListColumn
    ''' <summary>
    ''' StartSearch captures both values on the UI thread before RunSearch reads them on the search
    ''' thread, so later edits to the text box cannot change a search that is already running.
    ''' </summary>
    Private _genreId As String, _searchText As String
    ''' <summary>
    ''' _searchThread is reused for the directory load, the search and the detail fetch of a
    ''' selected row, so StopSearch aborts whichever of these is running. _thumbnailThread is
    ''' started once and loops forever. _cacheThread is created at most once per control, when the
    ''' cache file is stale.
    ''' </summary>
    Private _searchThread As Threading.Thread, _thumbnailThread As Threading.Thread, _cacheThread As Threading.Thread
    ''' <summary>
    ''' Guards DigitalPodcasts.dat so that a background cache rewrite and a LoadCategory read cannot
    ''' interleave on the same file.
    ''' </summary>
    Private ReadOnly _cacheLock As New Object
    ''' <summary>
    ''' Results in arrival order. _sortedResults holds the same entry objects sorted by title, so a
    ''' thumbnail loaded for one list also appears in the other.
    ''' </summary>
    Private ReadOnly _results As New List(Of PodcastEntry)
    Private ReadOnly _sortedResults As New List(Of PodcastEntry)
    ''' <summary>
    ''' _displayedResults refers to either _results or _sortedResults. Row indices in
    ''' _pendingThumbnails index into it, so after a sort toggle the same index names a different
    ''' entry.
    ''' </summary>
    Private _displayedResults As List(Of PodcastEntry), _sortByName As Boolean
    ''' <summary>
    ''' Grid row indices waiting for a thumbnail. The list is locked on itself because DrawResultRow
    ''' adds to it on the UI thread while ThumbnailLoop removes from it.
    ''' </summary>
    Private ReadOnly _pendingThumbnails As New List(Of Integer)
    ''' <summary>
    ''' An auto-reset event, so each Set releases one WaitOne in ThumbnailLoop, which then drains
    ''' the whole queue before it waits again.
    ''' </summary>
    Private ReadOnly _thumbnailSignal As New Threading.AutoResetEvent(False)
    ''' <summary>
    ''' The 220-pixel artwork of the selected result. It is disposed when the selection changes,
    ''' when results clear, or when newer art for the same entry replaces it.
    ''' </summary>
    Private _artwork As Bitmap
    ''' <summary>
    ''' The last source index applied. OnSourceChanged compares against it so that re-selecting the
    ''' same source does nothing.
    ''' </summary>
    Private _sourceIndex As Integer
    Private _currentCategory As OpmlOutline
    ''' <summary>
    ''' LoadCategory(Nothing) appends to this list without clearing it, so OnSourceChanged clears it
    ''' first to avoid duplicated category rows.
    ''' </summary>
    Private ReadOnly _categoryNames As New List(Of String)
    ''' <summary>
    ''' Recomputed on each details paint and left as Rectangle.Empty when the entry has no FeedUrl,
    ''' so the hover and click handlers ignore the panel.
    ''' </summary>
    Private _homeLinkRect As Rectangle
    ''' <summary>
    ''' Read in pairs. Each odd element is the first LabelSet argument and the even element before
    ''' it is the second. If the length is odd, the last element is ignored: with five elements the
    ''' loop fills only slots 1 and 2.
    ''' </summary>
    Private ReadOnly _genres As String()
    ''' <summary>
    ''' One renderer is shared by every entry without a real thumbnail. Code checks whether a
    ''' thumbnail is still the placeholder by comparing ylm against it, and ReleaseThumbnail skips
    ''' it.
    ''' </summary>
    Private Shared s_defaultIcon As FileServices.AlbumArtRenderer
    Private Shared ReadOnly s_iconSize As Integer = DisplayScale.LineHeight + DisplayScale.ScaleTable(6)
    Private ReadOnly _subscribeText As String, _unsubscribeText As String

    ''' <summary>
    ''' GetHbitmap creates a separate GDI bitmap, so the scaled RSS icon can be disposed once the
    ''' shared renderer holds that handle.
    ''' </summary>
    Shared Sub New()
        Using bmp As Bitmap = ImageLoader.ezo(IconResources.RssFeedIcon, New Size(s_iconSize, s_iconSize), Drawing2D.InterpolationMode.HighQualityBicubic)
            s_defaultIcon = New FileServices.AlbumArtRenderer(bmp.GetHbitmap(), bmp.Size)
        End Using
    End Sub

    Public Sub AddSelectionChangedHandler(ByVal handler As SelectionChangedHandler)
        AddHandler SelectionChanged, handler
    End Sub

    Public Sub RemoveSelectionChangedHandler(ByVal handler As SelectionChangedHandler)
        RemoveHandler SelectionChanged, handler
    End Sub

    ''' <summary>
    ''' Focuses the search box and wires Enter to SearchButton and Escape to CloseButton on the
    ''' hosting form.
    ''' </summary>
    Public Sub SetDefaultButtons(ByVal win As FormBase)
        SearchTextBox.FocusControl()

        win.AcceptButton = SearchButton
        win.CancelButton = CloseButton
    End Sub

    ''' <summary>
    ''' Acts only on a thread that is still running. The aborted thread receives
    ''' ThreadAbortException, which the directory loader deliberately does not report as a failure.
    ''' </summary>
    Private Sub StopSearch()
        If _searchThread IsNot Nothing AndAlso _searchThread.IsAlive Then
            _searchThread.Abort()
            _searchThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Frees per-entry thumbnails before clearing both lists. _displayedResults points at one of
    ''' these lists, so it becomes empty too until ShowResults runs again.
    ''' </summary>
    Private Sub ClearResults()
        For i As Integer = 0 To _results.Count - 1
            _results(i).ReleaseThumbnail()
        Next
        _results.Clear()
        _sortedResults.Clear()
        If _artwork IsNot Nothing Then
            _artwork.Dispose()
            _artwork = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on each source change but acts only when the index differs from the applied one. It
    ''' aborts any search, empties both grids and the results, and for source 1 loads the cached
    ''' directory on a background thread, showing "searching..." until that thread repopulates the
    ''' categories.
    ''' </summary>
    Private Sub OnSourceChanged(ByVal sender As Object, ByVal e As EventArgs)
        If SourceComboBox.aoie <> _sourceIndex Then
            StopSearch()

            _sourceIndex = SourceComboBox.aoie

            ResultsGrid.__nfaa4735e26e9f2f6504cc52d()
            _categoryNames.Clear()

            ClearResults()

            ' For source 1 this shows an empty category list at this point, because _categoryNames
            ' was just cleared; the real list arrives from the background call to
            ' PopulateCategories.
            PopulateCategories()

            ResultsGrid.Invalidate(True)
            CategoryGrid.Invalidate(True)
            DetailsPanel.Invalidate()

            If _sourceIndex = 1 Then
                ResultsGrid.Cursor = Cursors.WaitCursor
                If HintLabel IsNot Nothing Then HintLabel.SetEnabled(False)
                StatusLabel.Text = Localiser.GetText("aTag.ctl.CC526F71", "searching...")
                StatusLabel.SetEnabled(True)
                StatusLabel.BringForward()

                _searchThread = New Threading.Thread(
                    Sub()
                        Try
                            Dim pdIndex As New OpmlOutline() With {.Url = CType("http://api.digitalpodcast.com/opml/digitalpodcast.opml", FilePath2)}

                            Dim pdData As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adin, "DigitalPodcasts.dat")
                            ' Shared by the synchronous first download and the background refresh.
                            ' It removes duplicate feeds within each category, then rewrites the
                            ' cache file under _cacheLock.
                            Dim workingUpdate As MethodInvoker =
                                Sub()
                                    For gi As Integer = 0 To pdIndex.Children.Count - 1
                                        'Eliminate duplicates.
                                        Dim h As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                                        Dim category As OpmlOutline = pdIndex.Children(gi)
                                        ' Scanning from the end keeps RemoveAt indices valid and
                                        ' keeps the last of any duplicates. For qgw values [A, B,
                                        ' a], "a" and B are added first, then A fails the
                                        ' case-insensitive Add and is removed, which leaves [B,
                                        ' a].
                                        For j As Integer = category.Feeds.Count - 1 To 0 Step -1
                                            If h.Add(category.Feeds(j).qgw) = False Then
                                                category.Feeds.RemoveAt(j)
                                            End If
                                        Next
                                    Next

                                    Try
                                    Finally
                                        SyncLock _cacheLock
                                            ' FileMode.Create truncates any older cache. The
                                            ' layout is an Int32 category count, then for each
                                            ' category its title, an Int32 feed count and each
                                            ' feed's qgw and qgx as length-prefixed strings, in
                                            ' the exact order LoadCategory reads them.
                                            Using fs As FileStream = FileServices.FileServices.FileService.yqk(pdData, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                                                Using bw As New BinaryWriter(fs)
                                                    bw.Write(pdIndex.Children.Count)
                                                    For i As Integer = 0 To pdIndex.Children.Count - 1
                                                        Dim current As OpmlOutline = pdIndex.Children(i)
                                                        bw.Write(current.Title)
                                                        bw.Write(current.Feeds.Count)
                                                        For c As Integer = 0 To current.Feeds.Count - 1
                                                            Dim g As FeedEntry = current.Feeds(c)
                                                            bw.Write(g.qgw)
                                                            bw.Write(CStr(g.qgx))
                                                        Next
                                                    Next
                                                End Using
                                            End Using
                                        End SyncLock
                                    End Try
                                End Sub

                            ' With a cache present, the stored data is used at once. A stale
                            ' cache, one whose ypz value is more than seven days before now in
                            ' UTC, is rebuilt on a separate thread that the UI does not wait for.
                            If FileServices.FileServices.FileService.ypv(pdData) Then
                                If _cacheThread Is Nothing Then
                                    If FileServices.FileServices.FileService.ypz(pdData) < DateTime.UtcNow.Subtract(New TimeSpan(7, 0, 0, 0)) Then
                                        _cacheThread = New Threading.Thread(
                                            Sub()
                                                ' Refresh errors are swallowed. If LoadFromText
                                                ' fails before the write, the existing cache file is
                                                ' left as it was.
                                                Try
                                                    pdIndex.LoadFromText()

                                                    workingUpdate.Invoke()
                                                Catch
                                                End Try
                                            End Sub) With {.IsBackground = True}
                                        _cacheThread.Start()
                                    End If
                                End If
                            Else
                                ' With no cache, the directory is downloaded and written on this
                                ' thread before it is read back, so the first use waits for the
                                ' network.
                                pdIndex.LoadFromText()
                                workingUpdate.Invoke()
                            End If

                            ' Reads the file just written or the existing cache. It returns the
                            ' first category and fills _categoryNames, which the UI callback then
                            ' shows.
                            _currentCategory = LoadCategory(Nothing)

                            ' A synchronous Invoke, so the category grid is populated before this
                            ' thread finishes.
                            Invoke(
                                New VoidHandler(
                                    Sub()
                                        If HintLabel IsNot Nothing Then HintLabel.SetEnabled(True)
                                        StatusLabel.SetEnabled(False)
                                        PopulateCategories()
                                        SearchTextBox.FocusControl()
                                        ResultsGrid.Cursor = Cursors.Default
                                    End Sub))
                        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
                            Try
                                Program.InvokeOnUi(New MethodInvoker(
                                    Sub()
                                        ResultsGrid.Cursor = Cursors.Default
                                        StatusLabel.Text = "Web service failed - try again later"
                                    End Sub))
                            Catch
                            End Try
                        End Try
                    End Sub) With {.IsBackground = True}

                _searchThread.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole cache file and takes the lock for the full read. VB evaluates a For limit
    ''' once, so each ReadInt32 in a loop header consumes exactly one stored count. With Nothing it
    ''' appends every title and returns the first category. With a name it returns the first
    ''' case-insensitive title match, or an empty OpmlOutline if none matches. A missing file
    ''' throws.
    ''' </summary>
    Private Function LoadCategory(ByVal categoryName As String) As OpmlOutline
        Dim cachePath As FilePath2 = TempFiles.ResolveFile(AppEnvironment.adin, "DigitalPodcasts.dat")
        SyncLock _cacheLock
            Dim allCatsCC As New OpmlOutline
            Using fe As FileStream = FileServices.FileServices.FileService.yqj(cachePath, FileShare.Read, FileOptions.SequentialScan, False)
                Using br As New BinaryReader(fe)
                    For i As Integer = 0 To br.ReadInt32 - 1
                        Dim curCat As New OpmlOutline() With {.Title = br.ReadString()}
                        For c As Integer = 0 To br.ReadInt32 - 1
                            Dim g As New FeedEntry
                            g.qgw = br.ReadString
                            g.qgx = New FilePath2(br.ReadString)
                            curCat.Feeds.Add(g)
                        Next
                        If categoryName Is Nothing Then
                            If i = 0 Then
                                allCatsCC = curCat
                            End If
                            _categoryNames.Add(curCat.Title)
                        Else
                            If String.Compare(curCat.Title, categoryName, StringComparison.OrdinalIgnoreCase) = 0 Then Return curCat
                        End If
                    Next
                    Return allCatsCC
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' Fills CategoryGrid for the current source and sets aohb to 0. Source 1 narrows the column by
    ''' the scrollbar width because its list can be long. Source 2 offers only "All Categories".
    ''' </summary>
    Private Sub PopulateCategories()
        CategoryGrid.__nfaa4735e26e9f2f6504cc52d()

        If _sourceIndex = 0 Then
            _categoryColumn.rcp = CategoryGrid.ItemWidth - 2
            Dim c(_genres.Length \ 2) As LabelSet

            c(0) = New LabelSet(Localiser.GetText("SubD.msg.AllCate", "All Categories"))

            For i As Integer = 0 To _genres.Length - 2 Step 2
                c(i \ 2 + 1) = New LabelSet(_genres(i + 1), _genres(i))
            Next

            CategoryGrid.qus(c)
            CategoryGrid.aohb = 0
        ElseIf _sourceIndex = 2 Then
            _categoryColumn.rcp = CategoryGrid.ItemWidth - 2

            CategoryGrid.qur(New LabelSet(Localiser.GetText("SubD.msg.AllCate", "All Categories")))
            CategoryGrid.aohb = 0
        Else
            _categoryColumn.rcp = CategoryGrid.ItemWidth - 2 - Settings.SkinSettings.ScaledVerticalScrollBarWidth()

            If _categoryNames.Count > 0 Then
                Dim cats(_categoryNames.Count - 1) As LabelSet
                For i As Integer = 0 To _categoryNames.Count - 1
                    cats(i) = New LabelSet(_categoryNames(i), _categoryNames(i))
                Next

                CategoryGrid.qus(cats)
                CategoryGrid.aohb = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' For source 1 the chosen category's feeds are reloaded from the cache. An unreadable cache
    ''' yields an empty outline, so the search then finds nothing instead of failing.
    ''' </summary>
    Private Sub OnCategorySelected(ByVal sender As Object, ByVal oData As ActionEventArgs)
        If _sourceIndex = 1 Then
            Try
                _currentCategory = LoadCategory(DirectCast(CategoryGrid.qtu().qyc(), String))
            Catch ex As Exception
                _currentCategory = New OpmlOutline
            End Try
        End If

        StartSearch()
    End Sub

    Private Sub FocusSearchBox(ByVal sender As Object, ByVal e As EventArgs)
        SearchTextBox.FocusControl()
    End Sub

    Private Sub FocusSearchBoxFromResults(ByVal sender As Object, ByVal e As EventArgs)
        SearchTextBox.FocusControl()
    End Sub

    ''' <summary>
    ''' Runs once: it disposes the hint, then passes its own handler to SearchTextBox.ajyl. Other
    ''' code checks HintLabel for Nothing because it can be gone.
    ''' </summary>
    Private Sub RemoveHint(ByVal sender As Object, ByVal e As EventArgs)
        HintLabel.Dispose()
        HintLabel = Nothing

        SearchTextBox.ajyl(New TextBoxControl.CellEditHandler(AddressOf RemoveHint))
    End Sub

    ''' <summary>
    ''' Both lists already exist after a search, so toggling only switches which one is displayed,
    ''' and a bold button font marks name order.
    ''' </summary>
    Private Sub ToggleSort(ByVal sender As Object, ByVal e As EventArgs)
        _sortByName = Not _sortByName

        SortButton.Font = If(_sortByName = False, Fonts.BaseFont, Fonts.BoldFont)

        ShowResults()
    End Sub

    Private Sub OnSearchClick(ByVal sender As Object, ByVal e As EventArgs)
        StartSearch()
    End Sub

    ''' <summary>
    ''' The first call starts the thumbnail thread, and later calls abort any running search thread
    ''' instead. Source 1 searches even with blank text: IndexOf("") returns 0, so every feed in the
    ''' category matches. For sources 0 and 2, blank text just leaves the grid empty.
    ''' </summary>
    Private Sub StartSearch()
        If _thumbnailThread IsNot Nothing Then
            StopSearch()
        Else
            _thumbnailThread = New Threading.Thread(AddressOf ThumbnailLoop) With {.IsBackground = True}
            _thumbnailThread.Start()
        End If

        ResultsGrid.__nfaa4735e26e9f2f6504cc52d()
        ResultsGrid.Invalidate(True)
        ClearResults()
        DetailsPanel.Invalidate()

        SubscribeButton.EnabledFlag = False

        _genreId = DirectCast(CategoryGrid.qtu().qyc(), String)
        _searchText = SearchTextBox.Text.Trim

        If _searchText.Length > 0 OrElse _sourceIndex = 1 Then
            ResultsGrid.Cursor = Cursors.WaitCursor
            StatusLabel.Text = Localiser.GetText("aTag.ctl.CC526F71", "searching...")
            StatusLabel.SetEnabled(True)
            StatusLabel.BringForward()
            _searchThread = New Threading.Thread(AddressOf RunSearch) With {.IsBackground = True}
            _searchThread.Start()
        End If
    End Sub

    Private Sub ShowResults()
        ' The sort choice is applied on each call, so ToggleSort and a new search both go through
        ' here.
        _displayedResults = If(_sortByName = True, _sortedResults, _results)

        ResultsGrid.Cursor = Cursors.Default

        ResultsGrid.__nfaa4735e26e9f2f6504cc52d()
        ' A scrollbar is assumed only above 19 rows. With 20 results the title column loses
        ' ScaledVerticalScrollBarWidth; with 19 it does not.
        _titleColumn.rcp = ResultsGrid.ItemWidth - _iconColumn.rcp - If(_displayedResults.Count <= 19, 0, Settings.SkinSettings.ScaledVerticalScrollBarWidth()) - 2

        ' StatusLabel is still enabled from StartSearch, so the "no matches" text stays visible in
        ' place of the grid.
        If _displayedResults.Count = 0 Then
            StatusLabel.Text = Localiser.GetText("Radio.msg.Nomafo", "No matches found")
        Else
            StatusLabel.SetEnabled(False)
            Dim items(_displayedResults.Count - 1) As LabelSet
            For i As Integer = 0 To _displayedResults.Count - 1
                ' Every shown entry without a thumbnail starts on the shared default icon, which
                ' is what makes DrawResultRow queue its thumbnail.
                If _displayedResults(i).ThumbnailImage Is Nothing Then _displayedResults(i).ThumbnailImage = s_defaultIcon
                ' The first cell stays empty because DrawResultRow paints the icon itself. The row
                ' data is the entry object, which other handlers cast back.
                items(i) = New LabelSet(New String() {"", _displayedResults(i).Title}, _displayedResults(i))
            Next
            ResultsGrid.qus(items)
            ResultsGrid.aohb = 0
        End If
        ResultsGrid.Invalidate(True)
    End Sub

    ''' <summary>
    ''' Custom painting for one result row: it draws the title and icon, then keeps the thumbnail
    ''' queue limited to rows near the visible window and adds this row if its real thumbnail is
    ''' still missing.
    ''' </summary>
    Private Sub DrawResultRow(ByVal sender As Object, ByVal e As ArtworkPaintEventArgs)
        Dim row As GridControlBase.GridRow = ResultsGrid.qtg(e.amew)

        Dim b As PodcastEntry = CType(row.qyc(), PodcastEntry)
        e.amfa.gzo(e.amev, b.Title, Fonts.BaseFont, row.qyb(1).qxt(), ContentAlignment.MiddleLeft, TextFlags.SingleLine, TextTrimming.Ellipsis, 1)

        Dim r As New Rectangle(4, e.amey.Y, s_iconSize, s_iconSize)
        ' Real thumbnails are centred in the icon square. With s_iconSize 30 and a 24-pixel-wide
        ' image, r.X moves from 4 to 7.
        If b.ThumbnailImage.ylm <> s_defaultIcon.ylm Then
            r.X += (s_iconSize - b.ThumbnailImage.yly()) \ 2
            r.Y += (s_iconSize - b.ThumbnailImage.yma()) \ 2
        End If

        b.ThumbnailImage.ymd(e.amev, r, Nothing)

        Dim start As Integer = ResultsGrid.aoha
        SyncLock _pendingThumbnails
            Dim exis As Boolean = False
            ' Walks backwards so that RemoveAt is safe. Indices outside aoha to aoha + 19 are
            ' dropped. With aoha 40 and queue [5, 42], painting row 43 removes 5, keeps 42 and
            ' adds 43.
            For i As Integer = _pendingThumbnails.Count - 1 To 0 Step -1
                If _pendingThumbnails(i) = e.amew Then
                    exis = True
                ElseIf _pendingThumbnails(i) < start OrElse _pendingThumbnails(i) > start + 19 Then
                    _pendingThumbnails.RemoveAt(i)
                End If
            Next
            ' A row is queued only while it shows the placeholder, has a thumbnail URL and is not
            ' already queued. A download that failed leaves the placeholder, so the next repaint
            ' queues that row again.
            If b.ThumbnailImage.ylm = s_defaultIcon.ylm AndAlso b.ThumbnailUrl.IsEmpty() = False AndAlso exis = False Then
                _pendingThumbnails.Add(e.amew)
                _thumbnailSignal.Set()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Background consumer that runs for the life of the control. It takes queued row indices
    ''' first-in first-out, downloads each thumbnail scaled to the icon square, stores it on the
    ''' entry and paints it straight onto the grid through the UI thread. Errors are swallowed per
    ''' item, so one bad URL does not stop the loop.
    ''' </summary>
    Private Sub ThumbnailLoop()
        Do
            Try
                Dim itemIndex As Integer = -1
                SyncLock _pendingThumbnails
                    If _pendingThumbnails.Count > 0 Then
                        itemIndex = _pendingThumbnails(0)
                        _pendingThumbnails.RemoveAt(0)
                    End If
                End SyncLock

                If itemIndex = -1 Then
                    _thumbnailSignal.WaitOne()
                Else
                    Dim entry As PodcastEntry = _displayedResults(itemIndex)
                    entry.ThumbnailImage = New FileServices.AlbumArtRenderer(ImageLoader.ezo(Browser.pyx(entry.ThumbnailUrl), New Size(s_iconSize, s_iconSize)))
                    Program.InvokeOnUi(New MethodInvoker(
                        Sub()
                            ' The row count may have shrunk since the index was queued, so
                            ' painting is skipped for rows that no longer exist.
                            If itemIndex < ResultsGrid.qth() Then
                                Dim row As GridControlBase.GridRow = ResultsGrid.qtg(itemIndex)
                                Using g As Graphics = ResultsGrid.qvg()
                                    Dim imgRect As New Rectangle(4, row.qxy().Y, s_iconSize, s_iconSize)
                                    ' A smaller image does not cover the placeholder, so the
                                    ' square is cleared with gzj before the image is drawn
                                    ' centred.
                                    If entry.ThumbnailImage.yly() < s_iconSize OrElse entry.ThumbnailImage.yma() < s_iconSize Then
                                        ResultsGrid.qnq.hac.gzj(g, imgRect)

                                        imgRect.X += (s_iconSize - entry.ThumbnailImage.yly()) \ 2
                                        imgRect.Y += (s_iconSize - entry.ThumbnailImage.yma()) \ 2
                                    End If

                                    entry.ThumbnailImage.ymd(g, imgRect, Nothing)
                                End Using
                            End If
                        End Sub))
                End If

            Catch
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Aborts any running background work, sets the subscribe button from the state already known,
    ''' then on a worker thread dims the details panel and fetches feed details once per entry,
    ''' caching them on entry.Details. Artwork is handed to the UI only if the same entry is still
    ''' selected; otherwise it is disposed.
    ''' </summary>
    Private Sub OnResultSelected(ByVal sender As Object, ByVal e As ActionEventArgs)
        StopSearch()

        Dim entry As PodcastEntry = CType(ResultsGrid.qtu().qyc(), PodcastEntry)
        ' The button stays disabled until details exist, because OnSubscribeClick needs
        ' entry.Details to act.
        SubscribeButton.EnabledFlag = entry.Details IsNot Nothing
        SubscribeButton.Text = If(SubscriptionManager.FindByUrl(entry.FeedUrl) Is Nothing, _subscribeText, _unsubscribeText)

        If _artwork IsNot Nothing Then
            _artwork.Dispose()
            _artwork = Nothing
        End If

        _searchThread = New Threading.Thread(
            Sub()
                Try
                    Using g As Graphics = DetailsPanel.CreateGraphics
                        Using br As New SolidBrush(Color.FromArgb(200, DetailsPanel._themeSet.hac.gyq))
                            g.FillRectangle(br, New Rectangle(1, 1, DetailsPanel.ItemWidth - 2, DetailsPanel.Height - 2))
                        End Using
                    End Using
                    DetailsPanel.Invalidate()

                    If entry.Details Is Nothing AndAlso entry.FeedUrl.IsEmpty() = False Then
                        entry.Details = PodcastFeed.FindSubscription(entry.FeedUrl, Nothing, Nothing)

                        ' A failed lookup marks the entry invalid, and PaintDetails then shows the
                        ' invalid-link message instead of a loading text.
                        entry.IsValid = entry.Details IsNot Nothing
                        If entry.IsValid Then
                            entry.Title = entry.Details.Title
                            ' Genres from the search result take precedence, and the feed's
                            ' categories fill them in only when the search gave none.
                            If String.IsNullOrEmpty(entry.Genres) Then entry.Genres = entry.Details.Categories

                            If entry.Details.ImageUrl.IsEmpty() = False Then
                                entry.ArtworkUrl = entry.Details.ImageUrl
                            End If

                            If entry.ArtworkUrl.IsEmpty() = False Then
                                Try
                                    Dim art As Bitmap = ImageLoader.ezo(Browser.pyx(entry.ArtworkUrl), New Size(220, 220))
                                    Program.InvokeOnUi(New MethodInvoker(
                                        Sub()
                                            If ResultsGrid.aohb <> -1 AndAlso ResultsGrid.qtu().qyc() Is entry Then
                                                If _artwork IsNot Nothing Then _artwork.Dispose()
                                                _artwork = art
                                                DetailsPanel.Invalidate()
                                            Else
                                                art.Dispose()
                                            End If
                                        End Sub))
                                Catch
                                End Try
                            End If

                        End If

                        DetailsPanel.Invalidate()
                        Program.InvokeOnUi(New MethodInvoker(Sub() SubscribeButton.EnabledFlag = entry.IsValid))
                    End If

                Catch
                End Try
            End Sub) With {.IsBackground = True}
        _searchThread.Start()
    End Sub

    ''' <summary>
    ''' Draws nothing without a selected row. Artwork is bottom-aligned to y = 230, so a
    ''' 200-pixel-tall image starts at y = 30; with no art, a 220-pixel outline is drawn. The text
    ''' lines stack from y = 240: title with a home icon, author, genres, then up to 13 small lines
    ''' of description.
    ''' </summary>
    Private Sub PaintDetails(ByVal sender As Object, ByVal e As PaintEventArgs)
        If ResultsGrid.aohb <> -1 Then
            Dim podcast As PodcastEntry = CType(ResultsGrid.qtu().qyc(), PodcastEntry)

            Dim ypos As Integer

            If _artwork Is Nothing Then
                Using myPen As Pen = New Pen(DetailsPanel._themeSet.hac.gza(0.2))
                    e.Graphics.DrawRectangle(myPen, New Rectangle((DetailsPanel.ItemWidth - 220 - 2) \ 2, 10, 219, 219))
                End Using
            Else
                e.Graphics.DrawImage(_artwork, New Point((DetailsPanel.ItemWidth - _artwork.Width - 2) \ 2, 230 - _artwork.Height))
            End If

            ypos = 240

            DetailsPanel._themeSet.hac.gzo(e.Graphics, podcast.Title, Fonts.BoldFont, New Rectangle(10, ypos, DetailsPanel.ItemWidth - 36, DisplayScale.LineHeight), ContentAlignment.MiddleLeft, TextFlags.SingleLine, TextTrimming.Ellipsis, 1)

            _homeLinkRect = Rectangle.Empty
            If podcast.FeedUrl.IsEmpty() = False Then
                _homeLinkRect = New Rectangle(DetailsPanel.ItemWidth - DisplayScale.ScaleTable(24), ypos - 1, DisplayScale.ScaleTable(14), DisplayScale.ScaleTable(14))
                e.Graphics.DrawImage(IconResources.HomeIcon, _homeLinkRect.Location)
            End If

            ypos += DisplayScale.LineHeight + 1

            DetailsPanel._themeSet.hac.gzo(e.Graphics, podcast.Author, Fonts.BaseFont, New Rectangle(10, ypos, DetailsPanel.ItemWidth - 20, DisplayScale.LineHeight), ContentAlignment.MiddleLeft, TextFlags.SingleLine, TextTrimming.Ellipsis, 1)

            ypos += DisplayScale.LineHeight + 2

            DetailsPanel._themeSet.hac.gzo(e.Graphics, podcast.Genres, Fonts.ItalicFont, New Rectangle(10, ypos, DetailsPanel.ItemWidth - 20, DisplayScale.LineHeight), ContentAlignment.TopLeft, TextFlags.SingleLine, TextTrimming.Ellipsis, 1)

            ypos += DisplayScale.LineHeight + 8

            Dim descHeight As Integer = DisplayScale.SmallLineHeight * 13
            Dim descRect As New Rectangle(10, ypos, DetailsPanel.ItemWidth - 20, descHeight)
            Dim cnn As Color = DetailsPanel._themeSet.hac.gza(0.5), flgs As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding

            ' Invalid takes precedence over loading, because a failed fetch leaves Details as
            ' Nothing as well.
            If Not podcast.IsValid Then
                TextRenderer.DrawText(e.Graphics, Localiser.GetText("SubD.msg.InvSub", "The podcast subscription link is no longer valid"), Fonts.ItalicFont, descRect, cnn, flgs)
                Return
            ElseIf podcast.Details Is Nothing Then
                TextRenderer.DrawText(e.Graphics, Localiser.LoadingText, Fonts.ItalicFont, descRect, cnn, flgs)
                Return
            Else
                If Not String.IsNullOrEmpty(podcast.Details.Description) Then
                    TextRenderer.DrawText(e.Graphics, podcast.Details.Description, Fonts.SmallFont, descRect, cnn, flgs)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A hand cursor appears only over the home icon's rectangle from the last paint.
    ''' </summary>
    Private Sub OnDetailsMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        If _homeLinkRect.Contains(e.Location) Then
            Cursor = Cursors.Hand
        ElseIf Cursor <> Cursors.Default Then
            Cursor = Cursors.Default
        End If
    End Sub

    Private Sub OnDetailsMouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        If Cursor <> Cursors.Default Then Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Passes FeedUrl to Browser.pyy when the home icon is clicked.
    ''' </summary>
    Private Sub OnDetailsMouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If _homeLinkRect.Contains(e.Location) Then
            Dim podcast As PodcastEntry = CType(ResultsGrid.qtu().qyc(), PodcastEntry)

            If podcast IsNot Nothing AndAlso podcast.FeedUrl.IsEmpty() = False Then
                Browser.pyy(podcast.FeedUrl, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The button text selects the action: any text other than the subscribe label deletes the
    ''' subscription. Subscribing unpauses the feed, applies the library defaults hvv and hvw, saves
    ''' the shown artwork as a JPEG cover named after the sanitised title, links or clears each
    ''' episode's artwork, and saves episodes and feed. SelectionChanged is raised after either
    ''' action.
    ''' </summary>
    Private Sub OnSubscribeClick(ByVal sender As Object, ByVal e As EventArgs)
        If ResultsGrid.aohb <> -1 Then
            Dim itemCC As PodcastEntry = CType(ResultsGrid.qtu().qyc(), PodcastEntry)
            Dim meta As PodcastFeed = itemCC.Details
            If meta IsNot Nothing Then
                meta.FeedUrl = itemCC.FeedUrl

                If SubscribeButton.Text <> _subscribeText Then
                    SubscriptionManager.DeleteSubscription(meta, True)
                    SubscribeButton.Text = _subscribeText
                Else
                    meta.IsPaused = False
                    meta.DownloadPolicy = AppState.ServiceHub.LibraryService.hvv
                    meta.aawe = AppState.ServiceHub.LibraryService.hvw

                    ' If the cover cannot be written, ImageUrl keeps whatever the fetched details
                    ' held, and the episodes link to that value.
                    If _artwork IsNot Nothing Then
                        Dim coverPath As FilePath2 = TempFiles.ResolveFile(CacheFolders.GetSubscriptionsFolder(), TempFiles.SanitizeFileName(meta.Title) + ".jpg")
                        Try
                            ImageLoader.ezv(ImageLoader.ezu(_artwork, Imaging.ImageFormat.Jpeg, Size.Empty), coverPath)
                            meta.ImageUrl = coverPath
                        Catch
                        End Try
                    End If

                    For Each c As PlaylistEntry In meta.Episodes
                        If meta.ImageUrl.IsEmpty() = True Then
                            c.Artwork.alxy()
                        Else
                            c.Artwork.alyb(New ArtworkLink(PictureType.Other, Nothing, ArtworkSource2.Link, meta.ImageUrl))
                        End If
                    Next

                    For Each trim As PlaylistEntry In meta.Episodes
                        TrackLibrary.SaveMetadata(trim)
                    Next

                    SubscriptionManager.SaveSubscription(meta, False)
                    SubscribeButton.Text = _unsubscribeText
                End If

                RaiseEvent SelectionChanged(Me, meta)
            End If
        End If
    End Sub

    Private Sub OnCloseClick(ByVal sender As Object, ByVal e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

#Region "Online match names"

    ''' <summary>
    ''' Runs on the search thread and only adds to _results and _sortedResults, which ShowResults
    ''' then reads on the UI thread. If anything throws, the partial results are shown along with a
    ''' failure message.
    ''' </summary>
    Private Sub RunSearch()
        Try
            If _sourceIndex = 0 Then
                Dim ws As New HttpRequester

                ' Asks for at most 80 podcasts. The term is URI-escaped, and genreId is appended
                ' only when the chosen category row carries one.
                Dim mainXmlCC As String = ws.almk(CType("https://itunes.apple.com/WebObjects/MZStoreServices.woa/wa/wsSearch?media=podcast&limit=80&term=" + Uri.EscapeDataString(_searchText) + If(String.IsNullOrEmpty(_genreId), "", "&genreId=" + _genreId), FilePath2))

                Using xw As New JsonReader(mainXmlCC)
                    Dim noDups As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    Dim curItem As PodcastEntry = Nothing
                    While xw.ReadNext()
                        ' Each "results" name closes the item being built and starts a new one. An
                        ' item is kept only with a FeedUrl and a title not seen before, compared
                        ' case-insensitively.
                        If xw.amie = "results" Then
                            If curItem IsNot Nothing AndAlso
                                    Not curItem.FeedUrl.IsEmpty() AndAlso noDups.Add(curItem.Title) Then
                                _results.Add(curItem)
                            End If
                            curItem = New PodcastEntry
                        ElseIf xw.amid = XmlNodeType.Element Then
                            Select Case xw.amie
                                Case "trackName"
                                    curItem.Title = xw.ReadAssignment()
                                Case "artistName"
                                    curItem.Author = xw.ReadAssignment()
                                Case "artworkUrl30"
                                    curItem.ThumbnailUrl = New FilePath2(xw.ReadAssignment())
                                Case "artworkUrl600"
                                    curItem.ArtworkUrl = New FilePath2(xw.ReadAssignment())
                                Case "genres"
                                    ' Genre names are read from a child reader, and the generic
                                    ' "Podcasts" entry is skipped. The names Podcasts, Comedy,
                                    ' Arts give "Comedy; Arts".
                                    Using sx As JsonReader = xw.ReadChild()
                                        While sx.ReadNext()
                                            If sx.amid = XmlNodeType.Element AndAlso String.Compare(sx.amie, "Podcasts", StringComparison.OrdinalIgnoreCase) <> 0 Then
                                                If curItem.Genres Is Nothing Then
                                                    curItem.Genres = sx.amie
                                                Else
                                                    curItem.Genres += "; " + sx.amie
                                                End If
                                            End If
                                        End While
                                    End Using
                                Case "feedUrl"
                                    curItem.FeedUrl = New FilePath2(xw.ReadAssignment())
                            End Select
                        End If
                    End While

                End Using
            ElseIf _sourceIndex = 2 Then
                ' Seconds since the Unix epoch. The same value goes into the X-Auth-Date header
                ' and into the hashed string, so the two must agree.
                Dim unixTime As Integer = CInt((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)
                Dim signature As String
                Using sha1 As New System.Security.Cryptography.SHA1Managed()
                    ' The SHA-1 digest is written as lowercase hex, two characters per byte, so
                    ' its 20 bytes become a 40-character Authorization value.
                    Dim hash As Byte() = sha1.ComputeHash(System.Text.Encoding.UTF8.GetBytes("YOUR_API_KEY_AND_SECRET" & unixTime))
                    Dim builder As New System.Text.StringBuilder(hash.Length * 2)
                    For Each elem As Byte In hash
                        builder.Append(elem.ToString("x2"))
                    Next
                    signature = builder.ToString()
                End Using

                Dim mainXmlCC As String = (New HttpRequester With {.allx = "MusicBee/3.7", .ally = New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("X-Auth-Date", unixTime.ToString()), New KeyValuePair(Of String, String)("X-Auth-Key", "YOUR_API_KEY"), New KeyValuePair(Of String, String)("Authorization", signature)}}).almk(CType("https://api.podcastindex.org/api/1.0/search/byterm?q=" + Uri.EscapeDataString(_searchText) + "&responseType=json", FilePath2))
                Using xw As New JsonReader(mainXmlCC)
                    Dim curItem As New PodcastEntry
                    Dim lastStatus As String
                    While xw.ReadNext()
                        If xw.amid = XmlNodeType.Element Then
                            Select Case xw.amie
                                Case "title"
                                    curItem.Title = xw.ReadAssignment()
                                Case "author", "ownerName"
                                    curItem.Author = xw.ReadAssignment()
                                Case "url"
                                    curItem.FeedUrl = CType(xw.ReadAssignment(), FilePath2)
                                Case "type"
                                    lastStatus = xw.ReadAssignment()
                            End Select
                        ElseIf xw.amid = XmlNodeType.EndElement AndAlso xw.amie = "feeds" AndAlso lastStatus = "0" Then
                            _results.Add(curItem)
                            curItem.ThumbnailImage = s_defaultIcon
                            curItem = New PodcastEntry
                        End If
                    End While
                End Using
            Else
                ' Local search: each feed of the selected category whose qgw contains the text,
                ' ignoring case, becomes an entry titled with qgw and using qgx as its FeedUrl.
                For i As Integer = 0 To _currentCategory.Feeds.Count - 1
                    Dim curItemM As FeedEntry = _currentCategory.Feeds(i)
                    If curItemM.qgw.IndexOf(_searchText, StringComparison.OrdinalIgnoreCase) <> -1 Then
                        _results.Add(New PodcastEntry With {.FeedUrl = curItemM.qgx, .Title = curItemM.qgw, .ThumbnailImage = s_defaultIcon})
                    End If
                Next
            End If

            ' Both lists hold the same entries, so thumbnails and details fetched later show up
            ' whichever order is displayed.
            _sortedResults.AddRange(_results)

            _sortedResults.Sort(New PodcastTitleComparer)

            Program.InvokeOnUi(New MethodInvoker(AddressOf ShowResults))
        Catch
            Try
                Program.InvokeOnUi(New MethodInvoker(
                    Sub()
                        ShowResults()
                        StatusLabel.Text = "Web service failed - try again later"
                    End Sub))
            Catch
            End Try
        End Try
    End Sub

#End Region

#Region "sort"
    ''' <summary>
    ''' Orders entries by title using ordinal comparison that ignores case, so "apple" sorts before
    ''' "Banana". List.Sort is not stable, so entries with equal titles may appear in either order.
    ''' </summary>
    Private NotInheritable Class PodcastTitleComparer
        Inherits Comparer(Of PodcastEntry)

        Public Overloads Overrides Function Compare(ByVal x As PodcastEntry, ByVal y As PodcastEntry) As Integer
            'order by podcast name
            Return String.Compare(x.Title, y.Title, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
#End Region

#Region "DL"
    ''' <summary>
    ''' One result row. Details, IsValid and the updated title and artwork URL are filled in lazily
    ''' by OnResultSelected; IsValid starts True so entries display normally until a lookup fails.
    ''' </summary>
    Private NotInheritable Class PodcastEntry
        Public Title, Author As String
        Public ThumbnailUrl, ArtworkUrl As FilePath2
        Public FeedUrl As FilePath2
        Public ThumbnailImage As FileServices.AlbumArtRenderer
        Public Genres As String
        Public IsValid As Boolean = True
        Public Details As PodcastFeed

        ''' <summary>
        ''' Calls ylq only on an entry's own thumbnail and skips any renderer whose ylm matches the
        ''' shared default icon, which other entries still use.
        ''' </summary>
        Public Sub ReleaseThumbnail()
            If ThumbnailImage IsNot Nothing AndAlso ThumbnailImage.ylm <> s_defaultIcon.ylm Then
                ThumbnailImage.ylq()
            End If
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Signature for SelectionChanged: the sender is this control and feed is the feed that was
    ''' just subscribed or unsubscribed.
    ''' </summary>
    Public Delegate Sub SelectionChangedHandler(ByVal sender As Object, ByVal feed As PodcastFeed)

End Class
