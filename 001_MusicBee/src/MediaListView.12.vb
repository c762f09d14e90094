' Implements the media list view's column sizing, sort and layout hooks, and holds the state and
' setup code of its nested virtual grid. Column width and order changes are copied back into
' Settings.Fields, and artwork columns are kept from being resized or sorted except where the
' album-and-tracks layout allows it. A column sort first cancels any panel load in progress and
' then rebuilds the panel on a new background thread from a snapshot of the current state. The
' grid signs up to PlayManager events in its constructor and signs off in Dispose.
' UpdateConfiguration derives per-layout flags and then calls UpdatePictureSize, and
' AutoSizeToWidth measures the displayed rows to share the viewport width among the columns.
Imports MusicBee
Imports MusicBee.Controls
Partial Friend Class MediaListView
    Inherits Controls.ListView
    Implements IMediaFileGrid

#Region "Events"

#End Region

#Region "Const"
#End Region

#Region "Sizing"
    ''' <summary>
    ''' Rating columns draw a star bitmap rather than text, so their content width is the fixed star
    ''' width. Every other column falls through to the base text measurement.
    ''' </summary>
    Protected Overrides Function GetColumnTextWidth(ByVal g As Graphics, ByVal rowIndex As Integer, ByVal colIndex As Integer) As Integer
        If Media.Fields.GetDataType(Me.Columns(colIndex).Field) = DataType.Rating Then Return StarRating.FixedSize.Width
        Return MyBase.GetColumnTextWidth(g, rowIndex, colIndex)
    End Function
    ''' <summary>
    ''' When column 0 holds artwork, or the large album layout is active, only some columns may be
    ''' resized. Column 0 can be resized only in the large album layout, where it has a minimum
    ''' width; in any other layout the drag is cancelled and a hint is shown. Column 1 can be
    ''' resized only in the large album layout with text on the right. If column 0 is not artwork
    ''' and the layout is not the large one, only column 0 is locked.
    ''' </summary>
    Protected Overrides Sub OnColumnWidthChanging(ByVal e As Controls.ColumnWidthChangingEventArgs)
        If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks OrElse Me.Settings.Fields(0).Code = Media.TagCode.Artwork Then
            If e.ColumnIndex = 0 Then
                If Me.Settings.ListType <> MediaListType.LargeAlbumAndTracks Then
                    e.Cancel = True
                    ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.UAaTltslac", "Use the ""Album and Tracks"" layout to show tracks grouped by album with a large album cover"))
                Else
                    ' Clamps rather than cancels. At 100% scaling, a drag to 40 px leaves the
                    ' column at 55 px.
                    If e.NewWidth < Display.GetDpiScaledWidth(55) Then e.NewWidth = Display.GetDpiScaledWidth(55)
                End If
            ElseIf e.ColumnIndex = 1 Then
                e.Cancel = Me.Settings.ListType <> MediaListType.LargeAlbumAndTracks OrElse Not Me.Settings.AlbumAndTracksLayout.TextOnRight
            End If
        Else
            If e.ColumnIndex = 0 Then e.Cancel = True
        End If
        ' The base is called even after a cancel, so it sees the final Cancel and NewWidth values.
        MyBase.OnColumnWidthChanging(e)
    End Sub
    ''' <summary>
    ''' Every column's width is written into the matching Settings.Fields entry and becomes its
    ''' UnconstrainedWidth, so Settings.Fields needs at least as many entries as Columns. The grid
    ''' is told before the base handler runs.
    ''' </summary>
    Protected Overrides Sub OnColumnWidthChanged(ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs)
        For i As Integer = Columns.Length - 1 To 0 Step -1
            Settings.Fields(i).Width = Columns(i).Width
            Columns(i).UnconstrainedWidth = Columns(i).Width
        Next
        Me.mediaGrid.OnColumnWidthChanged(e)
        MyBase.OnColumnWidthChanged(e)
    End Sub
    ''' <summary>
    ''' Builds Settings.Fields again in the new display order. Each field is looked up by its
    ''' column's field code and given that column's current width. The sort columns are saved as
    ''' well, so both settings match the reordered view.
    ''' </summary>
    Protected Overrides Sub OnColumnsReordered(ByVal e As Controls.ColumnsReorderedEventArgs)
        Dim fields As New List(Of Media.Field)
        For i As Integer = 0 To Me.Columns.Length - 1
            Dim field As Media.Field = Media.Fields.GetValue(Me.Columns(i).Field)
            field.Width = Me.Columns(i).Width
            fields.Add(field)
        Next
        Me.Settings.Fields = fields.ToArray
        Me.Settings.SortColumns = Me.SortColumns
        MyBase.OnColumnsReordered(e)
    End Sub
#End Region

#Region "Sort"
    ''' <summary>
    ''' With a custom sort handler, the base class decides everything and none of the artwork rules
    ''' below apply. Otherwise, clicks on artwork columns are cancelled before any sort state is
    ''' changed.
    ''' </summary>
    Protected Overrides Sub OnSortOrderChanging(ByVal e As Controls.SortOrderChangingEventArgs)
        If Me.CustomSortHandler Then MyBase.OnSortOrderChanging(e) : Return
        If Me.Settings.ListType <> MediaListType.LargeAlbumAndTracks AndAlso e.ColumnIndex = 0 Then
            e.Cancel = True : Return
        End If
        ' In track detail mode with artwork in column 0, column 1 is also excluded from sorting.
        If Me.Settings.ListType = MediaListType.TrackDetail AndAlso Me.Columns(0).Field = Media.TagCode.Artwork AndAlso e.ColumnIndex = 1 Then
            e.Cancel = True : Return
        End If
        ' In the large album layout, the column that may be sorted depends on which side the text
        ' is on. With text on the right, column 0 is cancelled; otherwise column 1 is cancelled.
        If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight AndAlso e.ColumnIndex = 0 Then
            e.Cancel = True : Return
        End If
        If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Not Me.Settings.AlbumAndTracksLayout.TextOnRight AndAlso e.ColumnIndex = 1 Then
            e.Cancel = True : Return
        End If
        ' A column click replaces any predefined sort order, so the column sort takes effect.
        Me.Settings.SortOverride = Media.DefinedSortOrder.None
        ' With text on the right, a click on column 1 while exactly one sort column exists clears
        ' the sort columns before the handler runs.
        If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight AndAlso e.ColumnIndex = 1 AndAlso Me.SortColumns.Length = 1 Then
            Me.SortColumns = New ColumnSortOrder() {}
        End If
        ' This path neither cancels the event nor calls the base handler; the sort is applied only
        ' through the handler.
        Me.columnSortHandler.Invoke()
    End Sub
    ''' <summary>
    ''' CancelCurrentPanelLoad must run before panelLoadThread is replaced, so an older build does
    ''' not keep running alongside the new one. GotoSelectedIndex on the state snapshot makes the
    ''' rebuilt panel return to the selected row. BuildAndShowPanel runs on the new thread, off the
    ''' UI thread.
    ''' </summary>
    Private Sub OnColumnSortChanging()
        CancelCurrentPanelLoad()
        Dim state As PanelState = Me.GetState()
        state.GotoSelectedIndex = True
        panelLoadThread = New System.Threading.Thread(Sub() Me.BuildAndShowPanel(True, state, Nothing))
        panelLoadThread.Start()
    End Sub
#End Region

#Region "Size and Layout Calculation"
    Protected Overrides Sub OnLayoutSizeChanged()
        MyBase.OnLayoutSizeChanged()
        ' Artwork is refitted only once the window handle exists and only in the large album
        ' layout, because that layout is the only one whose artwork follows the column size.
        If Me.IsHandleCreated AndAlso Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then Me.mediaGrid.RefitAlbumAndTracksArtwork()
    End Sub
#End Region

#Region "Mouse and Keyboard Events"
    Protected Overridable Sub OnGridFileDragDrop(ByVal e As MediaFileDragDropEventArgs)
        RaiseEvent DragDrop(Me, e)
    End Sub
    Protected Sub OnFilesDeleted(ByVal files As List(Of Media.MediaFile), ByVal forcePermanentDelete As Boolean)
        RaiseEvent FilesDeleted(files, forcePermanentDelete)
    End Sub
    ''' <summary>
    ''' Succeeds only for a MediaListViewGrid and returns its Parent. For any other control it
    ''' returns False and leaves parentControl as it was.
    ''' </summary>
    Public Shared Function TryGetParentControl(ByVal control As Control, ByRef parentControl As Control) As Boolean
        If Not TypeOf control Is MediaListViewGrid Then Return False
        parentControl = DirectCast(control, MediaListViewGrid).Parent
        Return True
    End Function

    ''' <summary>
    ''' Base hook that returns False; a derived view may override it.
    ''' </summary>
    Protected Overridable Function PopupDragToLeftSidebarEnabled() As Boolean
        Return False
    End Function
    Protected Overridable Function ShowDragToLeftSidebarPopup() As Boolean
        Return False
    End Function

#End Region

#Region "SubClasses"
    Partial Protected Class MediaListViewGrid
        Inherits Controls.ListView.VirtualListViewGrid
        Protected Shared tickImage As Bitmap = Nothing
        ''' <summary>
        ''' The translation is fetched once for the type, when the type is first used.
        ''' </summary>
        Private Shared ReadOnly selectedPrompt As String = Localisation.GetTranslation("Main.msg.selected:", "selected: ")

#Region "Highlighting"
        Public RowColors As ColorSet
        Public RatingsColors As ColorSet
#End Region

        ''' <summary>
        ''' Starts as an empty array, not Nothing, so code can read its length before any files are
        ''' loaded.
        ''' </summary>
        Public SourceFiles As Media.MediaFile() = {}
        Public YearSortField As Media.TagCode

        ''' <summary>
        ''' The owning list view, set once by the constructor. Configuration values such as AutoFit,
        ''' column widths and StatusAlertFieldHandler are read from it.
        ''' </summary>
        Protected ReadOnly parent As MediaListView
        Protected parentIsMainWindow As Boolean = False
        Protected statusAlertFieldHandler As StatusAlertFieldHanlderDelegate

#Region "Files"
        Protected sourceIndexedFiles As IndexedMediaFile()
        Protected included As BitArray
        Protected includedCount As Integer

        Protected sourceFilesFiltered As Boolean = False
        Protected backingFilesReady As Boolean = False
        Protected backingFileList As IndexedMediaFile() = {}
        Protected backingRowList As RowInformation()
        ''' <summary>
        ''' The build arrays are separate fields from the backing arrays that the grid reads rows
        ''' from.
        ''' </summary>
        Protected buildFileList As IndexedMediaFile()
        Protected buildRowList As RowInformation()
        Protected backingIsAlternateRow As BitArray

        Protected compressedAlbums As CompressedAlbumInformation()
        Protected hiddenFileIndices As Integer()
        Protected hiddenFiles As Media.MediaFile()()

        ''' <summary>
        ''' These lists are read-only references: their contents may change, but the list objects
        ''' are never replaced.
        ''' </summary>
        Protected ReadOnly hiddenSelectedIndices As New List(Of Integer)
        Protected ReadOnly expandedAlbums As New List(Of Integer)
        Protected ReadOnly consolidatedAlbums As New List(Of AlbumFiles)

        Protected showGroupingHeader As Boolean
        Protected compressAlbumFiles As Boolean

        Protected isAutoPlaylist As Boolean
#End Region

        Protected artworkColumnWidth As Integer
        Protected artworkColumnsSize As System.Drawing.Size
        Protected minRowsPerPicture As Integer
        Protected minRowsPerPictureUnrounded As Double

#Region "Ratings Colums (Track Details mode)"
        ''' <summary>
        ''' Bound to this grid when the grid is created. The constructor sizes its bounds to the
        ''' fixed star size.
        ''' </summary>
        Protected ReadOnly ratingsHandler As New StarRating(Me)
#End Region

        Protected applySortVersion As Integer = 0
        Protected buildPanelVersion As Integer = 0
        ''' <summary>
        ''' Guards the shared unknown-album icon, which is shared by all grid instances.
        ''' </summary>
        Protected Shared ReadOnly unknownAlbumThumbIconLock As New Object
        Protected Shared unknownAlbumThumbIcon As Win32.GdiBitmap

        Protected mouseOverPictureTextRect As Rectangle = Rectangle.Empty
        ''' <summary>
        ''' -1 means that no picture is under the mouse.
        ''' </summary>
        Protected mouseOverPictureTopRowIndex As Integer = -1, mouseOverPictureFieldIndex As Integer = -1
        Protected mouseOverPictureFieldCode As Media.TagCode = Media.TagCode.None
        Protected mouseOverHiddenFilesBounds As Rectangle
        Protected currentPlayingTrackIndex As Integer = -1

        Protected minRightTextWidth As Integer
        ''' <summary>
        ''' New Rectangle(2) creates three elements, indices 0 to 2. That matches the three
        ''' thumbnail fields per side that UpdateConfiguration scans.
        ''' </summary>
        Protected leftThumbFieldBounds As Rectangle() = New Rectangle(2) {}
        Protected rightThumbFieldBounds As Rectangle() = New Rectangle(2) {}

        Protected searchFor As String
        Protected inPanelDragDrop As Boolean = False
        Protected querySourcePanel As Control
        Protected lastKeyPressTime As Long

#Region "Highlighting"
        Protected isHighlightFieldDisplayed As Boolean
        Protected Shared notLoveImage As Bitmap
        Protected blockColorHighlighting As Color
        Protected blockIconHighlighting As Win32.SynchronisedBitmap
        Protected textColorHighlighting As Color
#End Region

        Protected snappedTrackRatingBounds As Rectangle = Rectangle.Empty
        Protected snappedTrackRating As Double
        Protected snappedTrackLoveBounds As Rectangle = Rectangle.Empty
        Protected ratingsYOffset As Integer

#Region "Icons"
        Protected playPausedCustomIcon As Bitmap
        Protected playingCustomIcon As Bitmap
        Protected playStatusBackground As Bitmap = Nothing
#End Region

        Protected sidePanelHoverTimer As Timer = Nothing
        Protected dragStartTimer As Timer = Nothing
        Protected dragStartMousePos As Point
        Protected contextMenu As CustomContextMenuStrip = Nothing

        ''' <summary>
        ''' Theme colours are read once, when the grid is created. Content(0) supplies the track
        ''' detail separator and Content(1) the album-and-tracks one.
        ''' </summary>
        Protected trackDetailsSeparatorColors As ColorElement = Global.MusicBee.Settings.CurrentTheme.Colors.Content(0).TrackSeparator
        Private Shared boldTextBaseY As Integer

        Protected ReadOnly albumAndTrackDetailsSeparatorColors As ColorElement = Global.MusicBee.Settings.CurrentTheme.Colors.Content(1).TrackSeparator
        Protected Shared ReadOnly artworkTextOverrideColor As Color = Global.MusicBee.Settings.CurrentTheme.Colors.Content(1).ArtworkText.ForeColor
        Private ReadOnly buildPanelLock As New Object

        ''' <summary>
        ''' ScrollMouseWheelIncrement starts at twice the system wheel lines; UpdatePictureSize may
        ''' lower it to one times for medium pictures. The three PlayManager events are shared, so
        ''' without the matching RemoveHandler calls in Dispose they would keep this grid reachable.
        ''' </summary>
        Public Sub New(ByVal parent As MediaListView)
            MyBase.New(parent)
            Me.parent = parent
            Me.ScrollMouseWheelIncrement = Global.MusicBee.Settings.EnvironmentSettings.MouseWheelScrollLines * 2
            Me.AllowDrop = True
            Me.ratingsHandler.Bounds = New Rectangle(0, 0, StarRating.FixedSize.Width, StarRating.FixedSize.Height)
            AddHandler Media.PlayManager.PlayStarted, AddressOf Me.PlayManager_PlayStarted
            AddHandler Media.PlayManager.PlayStateChanged, AddressOf Me.PlayManager_PlayStateChanged
            AddHandler Media.PlayManager.PlayStopped, AddressOf Me.PlayManager_PlayStopped
        End Sub
        ''' <summary>
        ''' The event handlers are removed whether or not disposing is True. The context menu is
        ''' disposed only on an explicit dispose. The two custom play icons are treated as a pair,
        ''' keyed on playingCustomIcon.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            RemoveHandler Media.PlayManager.PlayStarted, AddressOf Me.PlayManager_PlayStarted
            RemoveHandler Media.PlayManager.PlayStateChanged, AddressOf Me.PlayManager_PlayStateChanged
            RemoveHandler Media.PlayManager.PlayStopped, AddressOf Me.PlayManager_PlayStopped
            If disposing AndAlso Not Me.contextMenu Is Nothing Then Me.contextMenu.Dispose()
            If Not Me.playingCustomIcon Is Nothing Then Me.playingCustomIcon.Dispose() : Me.playPausedCustomIcon.Dispose()
            If Not Me.playStatusBackground Is Nothing Then Me.playStatusBackground.Dispose()
            If Not Me.sidePanelHoverTimer Is Nothing Then Me.sidePanelHoverTimer.Dispose()
            MyBase.Dispose(disposing)
        End Sub
        ''' <summary>
        ''' Calls UpdatePictureSize partway through, so artwork sizing always uses the layout flags
        ''' set just before it.
        ''' </summary>
        Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
            Me.statusAlertFieldHandler = Me.parent.StatusAlertFieldHandler
            ' Only the thumbnail layout with normal vertical spacing gets a top highlight margin
            ' of 2. UpdatePictureSize may later set the margin again for track detail artwork.
            Me.RowHighlightTopMargin = If(Me.Settings.ListType <> MediaListType.Thumbnail OrElse Me.Settings.CompressVerticalSpacing, 0, 2)
            ' When the parent auto-fits its columns, the columns are meant to fill the width, so
            ' the horizontal scroll bar is turned off.
            Me.SetHorizontalScrollBarEnabled(Not Me.parent.AutoFit)
            If Me.Settings.ListType <> MediaListType.LargeAlbumAndTracks Then
                Me.showGroupingHeader = False
                Me.compressAlbumFiles = False
                Me.smallIncrement = 2
            Else
                ' AndAlso binds tighter than OrElse. The header therefore needs AllowArtworkHeader
                ' plus the matching default or playlist option. Compression below has no
                ' AllowArtworkHeader gate.
                Me.showGroupingHeader = Me.Settings.AllowArtworkHeader AndAlso (Not Me.Settings.ContentIsPlaylist AndAlso Me.Settings.AlbumAndTracksLayout.ShowHeaderDefault OrElse Me.Settings.ContentIsPlaylist AndAlso Me.Settings.AlbumAndTracksLayout.ShowHeaderPlaylists)
                Me.compressAlbumFiles = Not Me.Settings.ContentIsPlaylist AndAlso Me.Settings.AlbumAndTracksLayout.CompressTracksDefault OrElse Me.Settings.ContentIsPlaylist AndAlso Me.Settings.AlbumAndTracksLayout.CompressTracksPlaylists
                Me.smallIncrement = 4
            End If
            ' The icons are recoloured in place to the default row text colour, so they stay
            ' readable on a transparent background.
            If Me.IsTransparentBackground AndAlso Not Me.playingCustomIcon Is Nothing Then
                ImagingHelper.RemapColors(Me.playingCustomIcon, Me.RowColors.Default.ForeColor, True)
                ImagingHelper.RemapColors(Me.playPausedCustomIcon, Me.RowColors.Default.ForeColor, True)
            End If
            Me.isAutoPlaylist = Me.Settings.ContentLocation.Type = ContentType.Playlist AndAlso Media.File.IsSmartPlaylist(Me.Settings.ContentLocation.Url)
            Me.UpdatePictureSize()
            ' Reset first, so leaving the thumbnail layout, or removing its rating field, drops
            ' the reserved star width.
            Me.minRightTextWidth = 0
            If Me.Settings.ListType = MediaListType.Thumbnail Then
                For i As Integer = 0 To 2
                    If Media.Fields.GetDataType(Me.Settings.ThumbListFieldsRight(i)) = DataType.Rating Then
                        Me.minRightTextWidth = StarRating.FixedSize.Width
                    End If
                Next
            End If
            ' Only the large album layout reads 250 rows ahead; the other layouts read none.
            Me.lookAheadCount = If(Me.Settings.ListType <> MediaListType.LargeAlbumAndTracks, 0, 250)
            Me.isHighlightFieldDisplayed = (Me.parent.GetColumnIndex(Media.TagCode.Highlight) <> -1)

            Dim fontTopAndBase As Integer() = Display.GetFontTopAndBase(Fonts.Default)
            ' Centres the star bitmap between fontTopAndBase(0) and fontTopAndBase(1), after
            ' offsetting by half the space the item height leaves around fontTopAndBase(2).
            ' Example: ItemHeight 21, fontTopAndBase = {3, 14, 16}, star height 9, gives 2 + 3 + 1 = 6.
            Me.ratingsYOffset = ((Me.ItemHeight - 1 - fontTopAndBase(2)) \ 2) + fontTopAndBase(0) + ((fontTopAndBase(1) - fontTopAndBase(0) - StarRating.FixedSize.Height) \ 2)
        End Sub
        Private Const partialLineGap As Double = 0.9
        ''' <summary>
        ''' The local minRowsPerPicture hides the field of the same name and holds the truncated row
        ''' count. The column width is kept from before, so the scroll bar is refitted only when the
        ''' artwork width really changes.
        ''' </summary>
        Public Sub UpdatePictureSize()
            Me.ScrollMouseWheelIncrement = Global.MusicBee.Settings.EnvironmentSettings.MouseWheelScrollLines * 2
            Dim minRowsPerPicture As Integer = Math.Truncate(Me.GetMinRowsPerPicture)
            ' Becomes True only in the large album layout, and only when the column 0 width
            ' differs from the cached artwork width.
            Dim imageRecompressionNeeded As Boolean = False
            Dim oldArtworkColumnWidth As Integer = Me.artworkColumnWidth
            Select Case Me.Settings.ListType
                Case MediaListType.TrackDetail
                    If Me.Settings.Fields Is Nothing OrElse Me.Settings.Fields(0).Code <> Media.TagCode.Artwork Then
                        Me.artworkColumnWidth = 0
                        Me.SetPictureCaching(False, False, Nothing)
                    Else
                        ' Medium pictures scroll one times the system wheel lines instead of two.
                        If Global.MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Medium Then Me.ScrollMouseWheelIncrement = Global.MusicBee.Settings.EnvironmentSettings.MouseWheelScrollLines
                        ' Example at ItemHeight 21 and 100% scaling: small pictures outside radio
                        ' are 20 px square; otherwise they are 17 px square with a 2 px top
                        ' margin.
                        If Me.Settings.ContentLocation.Type <> ContentType.Radio AndAlso Global.MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Small Then
                            Me.artworkColumnWidth = Me.ItemHeight - 1
                        Else
                            Me.RowHighlightTopMargin = Display.DpiScaledPx(2)
                            Me.artworkColumnWidth = Me.ItemHeight - Display.DpiScaledPx(4)
                        End If
                        Me.artworkColumnsSize = New Size(Me.artworkColumnWidth, Me.artworkColumnWidth)
                        Me.SetPictureCaching(True, imageRecompressionNeeded, Me.artworkColumnsSize)
                    End If
                Case MediaListType.Thumbnail
                    If Global.MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.None Then
                        Me.artworkColumnWidth = 0
                        Me.SetPictureCaching(False, False, Nothing)
                    Else
                        If Global.MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize = PictureSize.Medium Then Me.ScrollMouseWheelIncrement = Global.MusicBee.Settings.EnvironmentSettings.MouseWheelScrollLines
                        ' Example at ItemHeight 40 and 100% scaling: the thumbnail is 38 px with
                        ' compressed spacing and 36 px without.
                        Me.artworkColumnWidth = Me.ItemHeight - Display.DpiScaledPx(If(Me.Settings.CompressVerticalSpacing, 2, 4))
                        Me.artworkColumnsSize = New Size(Me.artworkColumnWidth, Me.artworkColumnWidth)
                        Me.SetPictureCaching(True, imageRecompressionNeeded, Me.artworkColumnsSize)
                    End If
                Case MediaListType.SmallAlbumAndTracks, MediaListType.LargeAlbumAndTracks
                    If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                        ' The picture spans whole rows less 8 px. At 3 rows of 20 px it is 52 px
                        ' square.
                        Dim pictureWidth As Integer = minRowsPerPicture * Me.ItemHeight - Display.DpiScaledPx(8)
                        Me.artworkColumnWidth = pictureWidth
                        Me.artworkColumnsSize = New Size(pictureWidth, pictureWidth)
                    Else
                        ' In the large layout the artwork follows the user-sized column 0, and a
                        ' change of width forces the cached images to be compressed again.
                        If Me.parent.Columns(0).Width <> Me.artworkColumnWidth Then
                            imageRecompressionNeeded = True
                            Me.artworkColumnWidth = Me.parent.Columns(0).Width
                        End If
                        If Not Me.Settings.AlbumAndTracksLayout.TextOnRight Then
                            ' With text below the picture, the cache size is the column width by
                            ' the height of the whole rows.
                            Me.artworkColumnsSize = New Size(Me.artworkColumnWidth, minRowsPerPicture * Me.ItemHeight)
                        Else
                            ' With text on the right, the width spans both columns less 18 px, and
                            ' the height is whichever is larger of that reduced column 0 width and
                            ' the height of the rows. Example: columns of 200 and 150, 4 rows of
                            ' 20, at 100% scaling: w = 182 and h = 80, so the size is 332 by 182.
                            Dim w As Integer = Me.artworkColumnWidth - Display.DpiScaledPx(18)
                            Dim h As Integer = minRowsPerPicture * Me.ItemHeight
                            If h > w Then w = h
                            Me.artworkColumnsSize = New Size(Me.artworkColumnWidth + Me.parent.Columns(1).Width - Display.DpiScaledPx(18), w)
                        End If
                    End If
                    Me.SetPictureCaching(True, imageRecompressionNeeded, Me.artworkColumnsSize)
            End Select
            ' Only a real change of artwork width with rows present needs the vertical scroll bar
            ' recalculated.
            If Me.artworkColumnWidth <> oldArtworkColumnWidth AndAlso Me.ItemCount > 0 Then
                Me.parent.RefitVericalScrollBar()
            End If
        End Sub
        ''' <summary>
        ''' Measures the text of displayed rows to find each column's widest content, clamps that to
        ''' minimum, maximum and current-width limits, then scales the columns to fill the client
        ''' width. Columns with a positive minimum are scaled first; columns with a zero minimum
        ''' share what is left.
        ''' </summary>
        Public Sub AutoSizeToWidth(ByVal fields As Media.Field())
            Me.Settings.Fields = fields
            Dim viewPortWidth As Integer = Me.ClientSize.Width
            ' For each column, up to 10 distinct strings of the greatest character count are kept.
            ' Equal lengths can measure to different pixel widths, so all of them are measured
            ' later.
            Dim fieldContentLengths(fields.Length - 1) As Integer, fieldMaxContents(fields.Length - 1) As HashSet(Of String)
            For f As Integer = 0 To fields.Length - 1
                fieldContentLengths(f) = 0
                fieldMaxContents(f) = New HashSet(Of String)(StringComparer.Ordinal)
            Next
            Dim largestRankNumber As Integer = 0
            ' Hidden rows are skipped, so largestRankNumber ends up as the count of displayed
            ' rows, which is the highest rank shown.
            For i As Integer = 0 To Me.backingFileList.Length - 1
                Dim mf As Media.MediaFile = Me.backingFileList(i).File
                If Not Me.backingFileList(i).IsFileDisplayed Then Continue For
                largestRankNumber += 1
                ' Column 0 is not scanned, and the listed codes have no measurable text. For those
                ' columns the content set stays empty and only the fixed rules below set their
                ' width.
                For c As Integer = 1 To fields.Length - 1
                    Select Case fields(c).Code
                        Case Media.TagCode.Artwork, Media.TagCode.StatusAlert, Media.TagCode.Rating, Media.TagCode.RatingLoveBan, Media.TagCode.RatingAlbum, Media.TagCode.Rank
                            Continue For
                    End Select
                    ' Reads the cell text through the grid's default indexer, by backing row and
                    ' column.
                    Dim val As String = Me(i, c)
                    If val.Length > fieldContentLengths(c) Then
                        fieldContentLengths(c) = val.Length
                        fieldMaxContents(c).Clear()
                        fieldMaxContents(c).Add(val)
                    ElseIf val.Length = fieldContentLengths(c) AndAlso fieldMaxContents(c).Count < 10 Then
                        fieldMaxContents(c).Add(val)
                    End If
                Next
            Next
            Dim minFieldWidths(fields.Length - 1) As Integer
            Dim idealFieldWidths(fields.Length - 1) As Integer
            Using g As Graphics = Me.CreateGraphics()
                ' Sample strings are measured once and serve as minimum widths for the numeric
                ' fields below.
                Dim fourDigitYearLength As Integer = TextRenderer.MeasureText(g, "2000", Me.Font, Size.Empty, TextFormatFlags.LeftAndRightPadding).Width
                Dim fourDigitThemesLength As Integer = TextRenderer.MeasureText(g, "99", Me.Font, Size.Empty, TextFormatFlags.LeftAndRightPadding).Width
                For c As Integer = 0 To fields.Length - 1
                    Dim field As Media.Field = fields(c)
                    minFieldWidths(c) = field.MinimumWidth
                    Select Case field.Code
                        Case Media.TagCode.Artwork
                            If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks Then
                                ' The large album artwork aims at eight rows of height plus 18 px,
                                ' for example 8 × 20 + 18 = 178 at 100% scaling.
                                idealFieldWidths(c) = Me.ItemHeight * 8 + Display.DpiScaledPx(18)
                            ElseIf Me.Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                                idealFieldWidths(c) = 0
                                minFieldWidths(c) = 0
                            Else
                                Dim thumbSize As Integer
                                If Me.Settings.ContentLocation.Type <> ContentType.Radio Then
                                    thumbSize = Me.ItemHeight - 1
                                Else
                                    thumbSize = Me.ItemHeight - Display.DpiScaledPx(4)
                                End If
                                idealFieldWidths(c) = thumbSize
                                minFieldWidths(c) = idealFieldWidths(c)
                            End If
                            Continue For
                        ' Status and rating columns keep their current width. Continue For also
                        ' skips the clamping below.
                        Case Media.TagCode.StatusAlert, Media.TagCode.Rating, Media.TagCode.RatingLoveBan, Media.TagCode.RatingAlbum
                            idealFieldWidths(c) = field.Width
                            Continue For
                    End Select
                    For Each maxContent As String In fieldMaxContents(c)
                        Dim w As Integer = TextRendering.MeasureText(g, maxContent, Me.Font, Size.Empty, TextPaddingStyle.LeftAndRight, TextTrimStyle.Clip).Width
                        If w > idealFieldWidths(c) Then idealFieldWidths(c) = w
                    Next
                    If field.Code = Media.TagCode.Genre Then idealFieldWidths(c) += Display.IconSize
                    Select Case field.Code
                        Case Media.TagCode.Rank
                            If field.MaximumWidth > 0 Then
                                ' Example: 250 displayed rows gives the width of "250." plus 2 px,
                                ' applied only when the field has a positive maximum width.
                                minFieldWidths(c) = TextRenderer.MeasureText(g, CStr(largestRankNumber) & ".", Me.Font, Size.Empty, TextFormatFlags.NoPadding).Width + Display.DpiScaledPx(2)
                            End If
                        Case Media.TagCode.DiscNo, Media.TagCode.DiscCount, Media.TagCode.TrackNo, Media.TagCode.TrackCount
                            minFieldWidths(c) = fourDigitThemesLength
                        Case Media.TagCode.FilePlayCount, Media.TagCode.FileSkipCount
                            ' The product is a Double that VB rounds when storing it as an
                            ' Integer; 20 px gives 34 px.
                            minFieldWidths(c) = fourDigitThemesLength * 1.7
                        Case Media.TagCode.DiscAndTrackNo
                            minFieldWidths(c) = TextRenderer.MeasureText(g, "9-99", Me.Font, Size.Empty, TextFormatFlags.LeftAndRightPadding).Width
                        Case Media.TagCode.YearOnly, Media.TagCode.Year
                            minFieldWidths(c) = fourDigitYearLength
                    End Select
                    ' Only the first matching branch applies. Example: a field 100 px wide with a
                    ' measured width of 200 and a maximum of 300 ends at 150. A measured width of
                    ' 30 with a minimum of 20 is raised to 50, half the current width.
                    If idealFieldWidths(c) < minFieldWidths(c) Then
                        idealFieldWidths(c) = minFieldWidths(c)
                    ElseIf idealFieldWidths(c) > field.MaximumWidth Then
                        idealFieldWidths(c) = field.MaximumWidth
                    ElseIf idealFieldWidths(c) > field.Width * 1.5 Then
                        idealFieldWidths(c) = field.Width * 1.5
                    ElseIf idealFieldWidths(c) < field.Width \ 2 Then
                        idealFieldWidths(c) = field.Width \ 2
                    End If
                Next
            End Using
            Dim totalIdealWidth As Integer = 0
            Dim anyFixedOverrides As Boolean = False
            For i As Integer = 0 To fields.Length - 1
                Dim field As Media.Field = fields(i)
                ' A width of Int32.MinValue marks a column that is left out of the totals here and
                ' set to 0 by the last loop.
                If field.Width = Int32.MinValue Then Continue For
                field.Width = idealFieldWidths(i)
                totalIdealWidth += field.Width
                If minFieldWidths(i) > 0 Then anyFixedOverrides = True
            Next
            If totalIdealWidth <= 0 Then Return
            ' Widths are adjusted only when auto-fit is on and the total differs from the
            ' viewport, or when the total is narrower than the viewport. Example: with auto-fit
            ' off, a total of 900 against 800 returns here with the ideal widths kept.
            If Not ((Global.MusicBee.Settings.GuiSettings.AutoFitColumns AndAlso totalIdealWidth <> viewPortWidth) OrElse totalIdealWidth < viewPortWidth) Then Return
            ' Columns with a positive minimum are scaled by the same ratio and clamped. Their
            ' pre-scale width leaves the total and their final width leaves the viewport, so the
            ' last loop shares only the space that remains.
            If anyFixedOverrides Then
                Dim scale As Double = CDbl(viewPortWidth) / CDbl(totalIdealWidth)
                For i As Integer = 0 To fields.Length - 1
                    Dim field As Media.Field = fields(i)
                    If minFieldWidths(i) <= 0 OrElse field.Width = Int32.MinValue Then Continue For
                    totalIdealWidth -= field.Width
                    Dim newWidth As Double = field.Width * scale
                    If newWidth < minFieldWidths(i) Then
                        field.Width = minFieldWidths(i)
                    ElseIf newWidth > field.MaximumWidth Then
                        field.Width = field.MaximumWidth
                    ElseIf field.Code <> Media.TagCode.Artwork OrElse newWidth < field.Width Then
                        field.Width = newWidth
                    End If
                    viewPortWidth -= field.Width
                Next
            End If
            ' Each zero-minimum column takes its share of the remaining width. The scale is worked
            ' out before the column leaves the total, and the last one takes exactly what is left,
            ' which absorbs rounding. Example: 300 px left, widths 100 and 50: the first gets 100
            ' × 2 = 200, then the second gets the remaining 100.
            For i As Integer = 0 To fields.Length - 1
                Dim field As Media.Field = fields(i)
                If field.Width = Int32.MinValue Then
                    field.Width = 0
                ElseIf minFieldWidths(i) = 0 Then
                    Dim scale As Double = CDbl(viewPortWidth) / CDbl(totalIdealWidth)
                    totalIdealWidth -= field.Width
                    If totalIdealWidth = 0 Then
                        field.Width = viewPortWidth
                    Else
                        field.Width *= scale
                    End If
                    viewPortWidth -= field.Width
                End If
            Next
        End Sub

    End Class
#End Region

End Class
