' Lists the distinct values of one tag across a set of media files as rows with thumbnails, a
' count line and optional group headers, plus a one-row-per-file mode for podcast subscriptions
' and playlists. The outer panel fixes the list's look and forwards nearly every call to the
' nested grid. In the grid, SetSourceFiles stores the files, BuildPanel turns them into the sorted
' listItems array and ShowPanel pushes the row count and repaints. LoadFiles and Reload run those
' steps on a background thread and hand the final display step back to the UI thread. BuildPanel
' holds buildLock, which OnPaint also takes, so a paint never sees a half-built list. Each picture
' comes from a thumbnail cache, a map from group to file, a genre icon folder or a pool of
' artist-picture workers, and a placeholder is drawn until one arrives.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Threading
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Win32

''' <summary>
''' Wraps the library ListView around a ThumbBrowserGrid. Its own work is colour and layout setup
''' and the field filter in RefreshFiles; the rest hands off to thumbGrid.
''' </summary>
Class ThumbBrowserPanel
    Inherits MusicBee.Controls.ListView

    ''' <summary>
    ''' The public constructor always creates a ThumbBrowserGrid. containerId is assigned before
    ''' CompleteNewInitialisation because the colour choice there reads it.
    ''' </summary>
    Public Sub New(ByVal containerId As PanelContainer)
        MyBase.New(GetType(ThumbBrowserGrid), ControlClassId.ThumbnailBrowser)
        Me.containerId = containerId

        ' grid is the instance created by the base constructor. The cast throws
        ' InvalidCastException unless the grid type derives from ThumbBrowserGrid, and the same
        ' holds for the protected constructor's gridType.
        thumbGrid = CType(grid, ThumbBrowserGrid)

        CompleteNewInitialisation()
    End Sub

    ''' <summary>
    ''' Lets a subclass supply its own grid type and control class id. Setup is the same as in the
    ''' public constructor.
    ''' </summary>
    Protected Sub New(ByVal containerId As PanelContainer, ByVal gridType As Type,
                      Optional ByVal classId As ControlClassId = ControlClassId.Control)
        MyBase.New(gridType, classId)
        Me.containerId = containerId

        thumbGrid = CType(grid, ThumbBrowserGrid)

        CompleteNewInitialisation()
    End Sub

    ''' <summary>
    ''' Shared setup for both constructors. It runs after containerId and thumbGrid are assigned.
    ''' </summary>
    Private Sub CompleteNewInitialisation()
        Header.BottomPadding = Display.DpiScaledPx(1)

        ' The filter-panel row colours are used only when the theme defines a filter row back
        ' colour and the panel sits in the main application window. Otherwise the file-list
        ' colours are used, with the back colour taken from the first content body's alternate
        ' row.
        If Not MusicBee.Settings.CurrentTheme.Colors.FilterPanel.Row.Default.BackColor.IsEmpty AndAlso
                containerId = PanelContainer.MainApplication Then
            Colors = MusicBee.Settings.CurrentTheme.Colors.FilterPanel.Row
            RowColors = MusicBee.Settings.CurrentTheme.Colors.FilterPanel.Row
            AlternateRowColors = MusicBee.Settings.CurrentTheme.Colors.FilterPanel.AlternateRow
            grid.ScrollBarColors = MusicBee.Settings.CurrentTheme.Colors.FilterPanel.ScrollBar
            ' The scroll bar background is alpha-blended against the row back colour, so a
            ' translucent scroll bar colour matches the rows behind it.
            grid.ScrollBarColors.Background.SetAlphaBlendedColors(RowColors.Default.BackColor)
        Else
            Colors = MusicBee.Settings.CurrentTheme.Colors.FileListContent
            Colors.Default.BackColor = MusicBee.Settings.CurrentTheme.Colors.Content(0).Body.AlternateRow.Default.BackColor
            ' RowColors and AlternateRowColors point at the same set in this branch, so rows are
            ' not striped.
            RowColors = Colors
            AlternateRowColors = RowColors
        End If

        ' Set after the branch because RowColors is only settled there.
        grid.Colors = RowColors

        ' The list is fixed to single selection, no drag-drop, sorting, resizing or reordering, no
        ' header and no borders. The order of the rows comes entirely from BuildPanel.
        AutoSize = True
        AutoHideScrollBars = False
        SelectionMode = System.Windows.Forms.SelectionMode.One
        AllowDrop = False
        AllowColumnSorting = False
        AllowColumnResize = False
        AllowColumnReorder = False
        AutoFit = True
        ShowHeader = False
        ShowBorders = False

        ' A single auto-fit column, so each row is one cell. Its text comes from the grid's
        ' SubItemText and it is painted by OnDrawSubItem.
        Columns = New MusicBee.Controls.ListView.ColumnHeader() {New MusicBee.Controls.ListView.ColumnHeader()}
    End Sub

    ''' <summary>
    ''' The base update runs first. Settings and RowColors are then copied into the grid before the
    ''' grid's own UpdateConfiguration, because that method reads both immediately.
    ''' </summary>
    Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
        MyBase.UpdateConfiguration(reset)

        thumbGrid.Settings = Settings

        thumbGrid.RowColors = RowColors

        thumbGrid.UpdateConfiguration(reset)
    End Sub

    ''' <summary>
    ''' Reports whether the grid's stored file array is missing or has a different length. Only the
    ''' lengths are compared.
    ''' </summary>
    Public Function IsSourceFilesChanged(ByVal sourceFiles As MediaFile()) As Boolean
        Return thumbGrid.IsSourceFilesChanged(sourceFiles)
    End Function

    Public Sub SetSourceFiles(ByVal sourceFiles As MediaFile())
        thumbGrid.SetSourceFiles(sourceFiles)
    End Sub

    Public Sub BuildPanel(ByVal included As BitArray)
        thumbGrid.BuildPanel(included)
    End Sub

    ''' <summary>
    ''' Marks the contents as shown before the grid pushes its row count and invalidates.
    ''' </summary>
    Public Sub ShowPanel(Optional ByVal synchronousPictureRetrieve As Boolean = False)
        IsContentsDisplayed = True
        thumbGrid.ShowPanel(synchronousPictureRetrieve)
    End Sub

    ''' <summary>
    ''' The list is copied to an array and loaded on a background thread. completionHandler runs on
    ''' the UI thread after the rows are shown.
    ''' </summary>
    Public Sub LoadFiles(ByVal files As List(Of MediaFile),
                         Optional ByVal completionHandler As MethodInvoker = Nothing)
        thumbGrid.LoadFiles(files.ToArray(), completionHandler)
    End Sub

    Public Sub Reload(Optional ByVal synchronousPictureRetrieve As Boolean = False)
        thumbGrid.Reload(synchronousPictureRetrieve)
    End Sub

    ''' <summary>
    ''' A refresh triggers a rebuild only for changes the list can show. Those are an unspecified
    ''' field (None), the displayed field, the grouping field, or artwork when albums are shown with
    ''' artwork enabled. For example, a Genre edit while the panel shows Artist with no grouping is
    ''' ignored.
    ''' </summary>
    Public Sub RefreshFiles(ByVal files As IList(Of MediaFile), ByVal updatedField As TagCode)
        If updatedField = TagCode.None OrElse updatedField = Settings.DisplayField OrElse
                updatedField = Settings.GroupByField OrElse
                (updatedField = TagCode.Artwork AndAlso Settings.DisplayField = TagCode.Album AndAlso
                 Not Settings.DisableArtwork) Then
            thumbGrid.RefreshFiles(files)
        End If
    End Sub

    ''' <summary>
    ''' This is the display field, or the group-by field when the selected row is a group header.
    ''' </summary>
    Public ReadOnly Property SelectedFilterField() As TagCode
        Get
            Return thumbGrid.SelectedFilterField
        End Get
    End Property

    ''' <summary>
    ''' Getting reads the value of the selected row. Setting selects the closest row and raises the
    ''' selection notification.
    ''' </summary>
    Public Property SelectedValue() As String
        Get
            Return thumbGrid.SelectedValue
        End Get
        Set(ByVal value As String)
            thumbGrid.SelectedValue = value
        End Set
    End Property

    ''' <summary>
    ''' raiseNotification = False moves the selection without notifying listeners.
    ''' </summary>
    Public Sub SetSelectedValue(ByVal value As String, Optional ByVal raiseNotification As Boolean = True)
        thumbGrid.SetSelectedValue(value, raiseNotification)
    End Sub

    ''' <summary>
    ''' Shadows the base event. The grid raises it just before showing its right-click menu, and a
    ''' handler that sets Cancel stops the menu from opening.
    ''' </summary>
    Public Shadows Event ContextMenuOpening(ByVal sender As CustomContextMenuStrip, ByVal e As CancelEventArgs)

    ''' <summary>
    ''' Private, but callable from the nested grid class, which is the only caller in this class.
    ''' </summary>
    Private Sub OnContextMenuOpening(ByVal sender As CustomContextMenuStrip, ByVal e As CancelEventArgs)
        RaiseEvent ContextMenuOpening(sender, e)
    End Sub

    ''' <summary>
    ''' Decides the colour scheme and which placeholder image slot the grid uses.
    ''' </summary>
    Protected ReadOnly containerId As PanelContainer
    ''' <summary>
    ''' Assigned by the owner. It reaches the grid only when UpdateConfiguration copies it across.
    ''' </summary>
    Public Settings As ThumbBrowserSettings
    Public IsContentsDisplayed As Boolean = False
    ''' <summary>
    ''' When not Nothing, these items are added after a separator in the grid's context menu,
    ''' replacing the send-to, add-to-playlist and paste-artwork group.
    ''' </summary>
    Public ContextMenuItems As ToolStripItem()

    Protected ReadOnly thumbGrid As ThumbBrowserGrid

    ''' <summary>
    ''' The virtual grid that does the real work. It aggregates tag values into listItems, fetches
    ''' and caches one picture per row and paints headers, rows and podcast entries. It also handles
    ''' type-ahead search and the context menu.
    ''' </summary>
    Protected Class ThumbBrowserGrid
        Inherits VirtualListViewGrid

        ''' <summary>
        ''' pictureCacheSizeFactor and the hover timeout are handed to the base grid. imagesIndex
        ''' selects slot 1 of the two placeholder arrays only in the main application window with
        ''' overridden filter-panel colours, so placeholders drawn for either colour scheme are kept
        ''' apart.
        ''' </summary>
        Public Sub New(ByVal parent As ThumbBrowserPanel)
            MyBase.New(parent)
            Me.parentPanel = parent

            pictureCacheSizeFactor = 1.0
            Colors = MusicBee.Settings.CurrentTheme.Colors.Content(0).Body.AlternateRow

            HoverTimeout = 500
            AutoHideScrollBars = True
            ScrollBars = System.Windows.Forms.ScrollBars.Vertical

            imagesIndex =
                If(parent.containerId = PanelContainer.MainApplication AndAlso
                   MusicBee.Settings.CurrentTheme.Colors.FilterPanelOverridden, 1, 0)
        End Sub

        ''' <summary>
        ''' Disposes the lazily created context menu, aborts a running load thread and releases both
        ''' placeholder slots. The genre and artist placeholders are always created together, so
        ''' checking the genre one is enough to dispose both.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If contextMenu IsNot Nothing Then
                contextMenu.Dispose()
            End If
            If loaderThread IsNot Nothing AndAlso loaderThread.IsAlive Then
                loaderThread.Abort()
            End If
            For i As Integer = 0 To 1
                If cachedGenreImage(i) IsNot Nothing Then
                    cachedGenreImage(i).Dispose()
                    cachedArtistImage(i).Dispose()
                End If
            Next

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Recomputes the display mode from Settings. That covers the effective field, circular
        ''' cropping, row height, scroll step, whether album counts are shown, and the picture size
        ''' and placeholders. Pictures are rebuilt only when their size or crop shape really
        ''' changed.
        ''' </summary>
        Public Overrides Sub UpdateConfiguration(Optional ByVal reset As Boolean = False)
            MyBase.UpdateConfiguration(reset)

            ' Rows are striped only when the theme defines filter-panel row colours and the grid
            ' is in the main application window, matching the outer panel's colour choice.
            allowAlternateRowColors = Not MusicBee.Settings.CurrentTheme.Colors.FilterPanel.Row.Default.BackColor.IsEmpty _
                                      AndAlso parentPanel.containerId = PanelContainer.MainApplication

            AllowDrop = parentPanel.AllowDrop

            ' Sort-artist fields are shown and looked up as plain Artist, so every later field
            ' check sees Artist.
            effectiveDisplayField = Settings.DisplayField
            If effectiveDisplayField = TagCode.SortArtist OrElse effectiveDisplayField = TagCode.SortAlbumArtist Then
                effectiveDisplayField = TagCode.Artist
            End If

            ' Circular cropping needs both the global circular-picture option and permission for
            ' artist pictures in this browser.
            Dim newCropToCircle As Boolean = MusicBee.Settings.GuiSettings.DrawCircularArtistPicture AndAlso
                                             MusicBee.Settings.PanelConfiguration.ThumbBrowser.AllowArtistPictures

            Dim allowCircularCrop As Boolean
            ' Only person-type fields may be cropped to a circle. Any other field forces square
            ' pictures whatever the setting says.
            Select Case effectiveDisplayField
                Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.SortComposer,
                     TagCode.OriginalArtist
                    allowCircularCrop = True

                    cropToCircle = newCropToCircle
                Case Else
                    cropToCircle = False

                    allowCircularCrop = False
            End Select

            ' Text-only rows get no highlight margin, except podcasts, which keep 1 scaled pixel.
            ' Rows with pictures get 2.
            If Settings.DisableArtwork Then
                If effectiveDisplayField <> TagCode.PodcastSubscription Then
                    RowHighlightTopMargin = 0
                Else
                    RowHighlightTopMargin = Display.DpiScaledPx(1)
                End If
            Else
                RowHighlightTopMargin = Display.DpiScaledPx(2)
            End If

            ' Except when albums themselves are listed, counts can be album counts instead of
            ' track counts. BuildPanel and the secondary text line both read this flag.
            showAlbumCount = effectiveDisplayField <> TagCode.Album AndAlso Not Settings.DisableShowAlbumCount

            ' Text-only mode (artwork disabled, or playlists) uses the font height plus 5 or 6
            ' scaled pixels per row, scrolls three times the system wheel lines and turns picture
            ' caching off.
            If Settings.DisableArtwork OrElse effectiveDisplayField = TagCode.Playlists Then
                ScrollMouseWheelIncrement = MusicBee.Settings.EnvironmentSettings.MouseWheelScrollLines * 3
                ItemHeight = Display.DefaultFontHeight +
                             Display.DpiScaledPx(
                                 If(effectiveDisplayField = TagCode.PodcastSubscription OrElse
                                    effectiveDisplayField = TagCode.Playlists, 5, 6))

                SetPictureCaching(False, False, Nothing)

                targetPictureSize = Size.Empty
            Else
                ' Picture mode scrolls twice the system wheel lines, because the rows are taller.
                ScrollMouseWheelIncrement = MusicBee.Settings.EnvironmentSettings.MouseWheelScrollLines * 2

                ' Compares against the last applied size, so a repeated call with unchanged
                ' settings does nothing costly.
                Dim sizeChanged As Boolean = (targetPictureSize.Height <> SmallPictureSize)

                ' A crop toggle matters only for person fields. Toggling it while genres are shown
                ' leaves the cache alone.
                Dim newCropToCircleAllowed As Boolean = (newCropToCircle <> lastCropToCircle AndAlso allowCircularCrop)

                If sizeChanged OrElse newCropToCircleAllowed Then
                    targetPictureSize = New Size(SmallPictureSize, SmallPictureSize)
                    ' The row is 4 scaled pixels taller than the picture, leaving room for the
                    ' 3-pixel offset used by PictureLocation.
                    ItemHeight = targetPictureSize.Height + Display.DpiScaledPx(4)

                    SetPictureCaching(True, False, targetPictureSize)

                    ' The placeholders are regenerated at the new size in this grid's slot.
                    ' Podcast mode never draws them, so none are created for it.
                    If effectiveDisplayField <> TagCode.PodcastSubscription Then
                        If cachedGenreImage(imagesIndex) IsNot Nothing Then
                            cachedGenreImage(imagesIndex).Dispose()
                            cachedArtistImage(imagesIndex).Dispose()
                        End If

                        ' The artist placeholder follows the crop shape. Its colours are remapped
                        ' unless the gallery's unknown-artist image has been overridden.
                        cachedArtistImage(imagesIndex) = GetNullImage(ImageGallery.ArtistIconLarge, 0.15F,
                                                                      Not ImageGallery.UnknownArtistImageOverride,
                                                                      newCropToCircle)
                        ' The genre placeholder is always square. It is remapped only when the
                        ' theme sets no genre thumbnail colour.
                        cachedGenreImage(imagesIndex) = GetNullImage(ImageGallery.GenreIconLarge, 0.15F,
                                                                     MusicBee.Settings.CurrentTheme.Colors.Controls.GenreThumbColor.IsEmpty,
                                                                     False)
                    End If

                    ' Layout is redone only on a reset. Other callers keep the current layout.
                    If reset Then
                        ConfigureLayout()
                    End If

                    ' Thumbnails already cached were drawn in the old crop shape, so the cache is
                    ' cleared and the visible rows are fetched again synchronously.
                    If newCropToCircleAllowed Then
                        ResetPictureCache()
                        ShowPanel(True)
                    End If
                End If
            End If

            ' Remembered so the next call can spot a crop toggle.
            lastCropToCircle = newCropToCircle
        End Sub

        ''' <summary>
        ''' True before any files are set and after ReleaseResources, so the owner knows it must
        ''' supply files again.
        ''' </summary>
        Public ReadOnly Property IsReactivationRequired() As Boolean
            Get
                Return (sourceFiles Is Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Drops the picture cache, the inclusion mask and the source files. IsReactivationRequired
        ''' then returns True.
        ''' </summary>
        Public Sub ReleaseResources()
            ResetPictureCache()
            included = Nothing
            sourceFiles = Nothing
        End Sub

        ''' <summary>
        ''' Builds a square placeholder at SmallPictureSize. The fill is the plain background for
        ''' circles and a 0.1 tint otherwise. When resetColors is set and the background brightness
        ''' is 0.35 or less, the icon is first remapped to light grey (220,220,220) so it stays
        ''' visible on a dark row.
        ''' </summary>
        Private Function GetNullImage(ByVal sourceImage As Bitmap, ByVal borderWeight As Single,
                                      ByVal resetColors As Boolean, ByVal cropToCircle As Boolean) As Bitmap
            Dim smallImage As Bitmap = New Bitmap(SmallPictureSize, SmallPictureSize, PixelFormat.Format32bppPArgb)

            Using g As Graphics = Graphics.FromImage(smallImage)
                Dim fillColor As Color = If(cropToCircle, Colors.Default.BackColor, Colors.Default(0.1))
                Dim borderColor As Color = Colors.Default(borderWeight)

                Dim targetRect As New Rectangle(0, 0, SmallPictureSize, SmallPictureSize)

                If Not resetColors OrElse Colors.Default.BackColor.GetBrightness() > 0.35 Then
                    ImageGenerator.DrawPicture(g, sourceImage, targetRect, cropToCircle, fillColor,
                                               borderColor, Colors.Default(0.1), Nothing, 0)
                Else
                    Using iconImage As Bitmap = ImagingHelper.RemapColors(sourceImage,
                                                                          Color.FromArgb(220, 220, 220), False)
                        ImageGenerator.DrawPicture(g, iconImage, targetRect, cropToCircle, fillColor,
                                                   borderColor, Colors.Default(0.1), Nothing, 0)
                    End Using
                End If
            End Using

            Return smallImage
        End Function

        ''' <summary>
        ''' Either 0 or 1, fixed at construction; it indexes cachedGenreImage and cachedArtistImage.
        ''' </summary>
        Private ReadOnly imagesIndex As Integer

        ''' <summary>
        ''' Podcasts use three font heights plus 2 pixels, so 47 for a 15-pixel font. Other fields
        ''' use 40 scaled pixels when ForceSmallThumb is set, and otherwise 40, 53 or 66 for the
        ''' Small, default and Large picture sizes.
        ''' </summary>
        Private ReadOnly Property SmallPictureSize() As Integer
            Get
                If effectiveDisplayField = TagCode.PodcastSubscription Then
                    Return Display.DefaultFontHeight * 3 + 2
                Else
                    If Settings.ForceSmallThumb Then
                        Return Display.DpiScaledPx(40)
                    Else
                        Select Case MusicBee.Settings.PanelConfiguration.ThumbBrowser.PictureSize
                            Case PictureSize.Small
                                Return Display.DpiScaledPx(40)
                            Case PictureSize.Large
                                Return Display.DpiScaledPx(66)
                            Case Else
                                Return Display.DpiScaledPx(53)
                        End Select
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' With grouping on, a selected group header filters by the group-by field and any other
        ''' row by the display field. Without grouping, or with nothing selected, the display field
        ''' is used.
        ''' </summary>
        Public ReadOnly Property SelectedFilterField() As TagCode
            Get
                If Settings.GroupByField <> TagCode.None AndAlso listItems IsNot Nothing AndAlso SelectedIndex >= 0 Then
                    Return If(listItems(SelectedIndex).IsGroupingSeparator, Settings.GroupByField, Settings.DisplayField)
                Else
                    Return Settings.DisplayField
                End If
            End Get
        End Property

        ''' <summary>
        ''' Podcast and playlist rows map one-to-one onto sourceFiles, so the selected index reads
        ''' the tag straight from the file. In other modes the All row, if present, and no selection
        ''' give Nothing. The first value row holding Localisation.EmptyValue gives "", so the
        ''' caller filters on an empty tag. Any other row returns its comparable value.
        ''' </summary>
        Public Property SelectedValue() As String
            Get
                If effectiveDisplayField = TagCode.PodcastSubscription Then
                    If SelectedIndex < 0 OrElse sourceFiles Is Nothing Then
                        Return Nothing
                    Else
                        Return sourceFiles(SelectedIndex)(TagCode.PodcastSubscription)
                    End If
                ElseIf effectiveDisplayField = TagCode.Playlists Then
                    If SelectedIndex < 0 OrElse sourceFiles Is Nothing Then
                        Return Nothing
                    Else
                        Return sourceFiles(SelectedIndex)(TagCode.Playlists)
                    End If
                ElseIf Settings.DisableAllItemsRow AndAlso SelectedIndex < 0 OrElse
                        Not Settings.DisableAllItemsRow AndAlso SelectedIndex <= 0 Then
                    Return Nothing
                ElseIf listItems Is Nothing OrElse SelectedIndex >= listItems.Length Then
                    Return Nothing
                ElseIf (Settings.DisableAllItemsRow AndAlso SelectedIndex = 0 OrElse
                        Not Settings.DisableAllItemsRow AndAlso SelectedIndex = 1) AndAlso
                        listItems(SelectedIndex).ComparableValue = Localisation.EmptyValue Then
                    Return ""
                Else
                    Return listItems(SelectedIndex).ComparableValue
                End If
            End Get
            Set(ByVal value As String)
                SetSelectedValue(value)
            End Set
        End Property

        ''' <summary>
        ''' Converts the value into the same comparable form BuildPanel uses for the display field,
        ''' then searches the value rows. Nothing clears the selection (index -1).
        ''' </summary>
        Public Sub SetSelectedValue(ByVal value As String, Optional ByVal raiseNotification As Boolean = True)
            Dim newIndex As Integer = -1

            If value IsNot Nothing Then
                Dim nameSorted As Boolean = MediaFileComparer.IsNameSortingField(Settings.DisplayField)
                Dim isComposer As Boolean = (Settings.DisplayField = TagCode.Composer)

                Dim comparableValue As String =
                    If(Not nameSorted, value,
                       If(Settings.DisplayField = TagCode.Album, MediaFileComparer.GetComparableAlbumName(value),
                          If(isComposer, MediaFileComparer.GetComparableComposerName(value),
                             MediaFileComparer.GetComparableArtistName(value))))

                ' Skips the All row when it exists.
                Dim index As Integer = If(Settings.DisableAllItemsRow, 0, 1)

                ' Rows sorted by count are not in alphabetical order, so only an exact
                ' case-insensitive match is accepted. With no match the selection is cleared.
                If Settings.SortByCount Then
                    For i As Integer = index To listItems.Length - 1
                        If String.Compare(listItems(i).ComparableValue, comparableValue, StringComparison.CurrentCultureIgnoreCase) = 0 Then
                            newIndex = i
                            Exit For
                        End If
                    Next
                Else
                    ' In alphabetical order, an empty-value row can only be first. A non-empty
                    ' search skips it, and an empty search is rewritten to its placeholder text so
                    ' it matches that row.
                    If index < listItems.Length AndAlso listItems(index).ComparableValue = Localisation.EmptyValue Then
                        If comparableValue.Length > 0 Then
                            index += 1
                        Else
                            comparableValue = Localisation.EmptyValue
                        End If
                    End If

                    ' Selects the first row not less than the value, so a missing value lands on
                    ' the next entry. For example, rows All, Abba, Beatles, Cream with the value
                    ' Blur select Cream at index 3. A value past the last row leaves -1.
                    For i As Integer = index To listItems.Length - 1
                        If String.Compare(listItems(i).ComparableValue, comparableValue, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            newIndex = i
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Only calls SetSelectedIndex when the index changes, so reselecting the same row
            ' raises no notification.
            If newIndex <> SelectedIndex Then
                SetSelectedIndex(newIndex, False, raiseNotification)
            End If
        End Sub

        ''' <summary>
        ''' True when no files are stored yet or the array lengths differ. Arrays of equal length
        ''' count as unchanged whatever they hold.
        ''' </summary>
        Public Function IsSourceFilesChanged(ByVal sourceFiles As MediaFile()) As Boolean
            Return (Me.sourceFiles Is Nothing OrElse sourceFiles.Length <> Me.sourceFiles.Length)
        End Function

        ''' <summary>
        ''' Resetting the grouping tag code forces GetCachedGroupingPicture to rebuild its
        ''' group-to-file map for the new files on its next lookup.
        ''' </summary>
        Public Sub SetSourceFiles(ByVal sourceFiles As MediaFile())
            Me.sourceFiles = sourceFiles
            cachedPictureGroupingDisplayTagCode = TagCode.None
        End Sub

        ''' <summary>
        ''' Builds listItems from sourceFiles, counting only files whose bit is set in included
        ''' (Nothing means all files). Rows are the optional All row, then group headers and value
        ''' rows in sorted order. The whole build holds buildLock, and the final swap also holds
        ''' drawingLock.
        ''' </summary>
        Public Sub BuildPanel(ByVal included As BitArray)
            SyncLock buildLock
                ' Bumped on every build. A running artist-picture worker compares it with the
                ' value it started with before painting on screen.
                buildPanelVersion += 1

                ' Old pictures belong to the old row indexes, so they are dropped before the rows
                ' change.
                ResetPictureCache()

                listItems = Nothing

                Me.included = included

                Dim counts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

                Select Case effectiveDisplayField
                    ' Podcast and playlist modes make one row per source file, titled by the Title
                    ' tag with a count of 1. They ignore included, add no All row and exit before
                    ' the sorting below.
                    Case TagCode.Playlists, TagCode.PodcastSubscription
                        SyncLock drawingLock
                            If sourceFiles IsNot Nothing Then
                                listItems = New FilterListValue(sourceFiles.Length - 1) {}

                                For i As Integer = 0 To sourceFiles.Length - 1
                                    listItems(i) = New FilterListValue(sourceFiles(i)(TagCode.Title), 1)
                                Next
                            End If

                            Exit Sub
                        End SyncLock
                End Select

                ' Pending artist picture requests carry row indexes from the previous list, so
                ' they are discarded.
                SyncLock retrieveArtists
                    retrieveArtists.Clear()
                End SyncLock

                ' When album counts are shown, this set lets each album count once, per value or
                ' once for files with no value. For example, ten tracks of one album by Artist A
                ' add 1 to A's count, not 10.
                Dim retrieveArtistSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                Dim nameSorted As Boolean = MediaFileComparer.IsNameSortingField(Settings.DisplayField)

                Dim isComposer As Boolean = (Settings.DisplayField = TagCode.Composer)
                Dim isAlbum As Boolean = (Settings.DisplayField = TagCode.Album)

                Dim groupNameSorted As Boolean = MediaFileComparer.IsNameSortingField(Settings.GroupByField)

                ' Year and decade grouping build numeric keys, so the newest group sorts first.
                Dim isYearOnly As Boolean = (Settings.GroupByField = TagCode.YearOnly OrElse
                                             Settings.GroupByField = TagCode.Decade)
                Dim isGroupComposer As Boolean = (Settings.GroupByField = TagCode.Composer)

                Dim allItemCount As Integer = 0

                If sourceFiles IsNot Nothing Then
                    Dim sb As New StringBuilder(256)

                    ' Count key for files with no value in the displayed tag. Group prefixes are
                    ' added in front of it when grouping is on.
                    Dim emptyValueKey As String = ChrW(0) & ChrW(0)
                    Dim previousGroup As String = ""

                    ' Files are visited in source order, skipping those cleared in the inclusion
                    ' mask.
                    For i As Integer = 0 To sourceFiles.Length - 1
                        If included Is Nothing OrElse included(i) Then
                            Dim file As MediaFile = sourceFiles(i)

                            ' previousGroup becomes this file's group prefix. It is reused for
                            ' every value the file contributes and rebuilt for each file.
                            If Settings.GroupByField <> TagCode.None Then
                                Dim groupValue As String = file(Settings.GroupByField)

                                If isGroupComposer Then
                                    previousGroup = MediaFileComparer.GetComparableComposerName(groupValue)
                                ElseIf isYearOnly Then
                                    ' Decade values must be five characters whose first four parse
                                    ' as a number. Other values get 99999, which sorts after every
                                    ' valid key.
                                    If Settings.GroupByField = TagCode.Decade Then
                                        ' decades
                                        Dim year As UShort
                                        If groupValue.Length <> 5 OrElse Not _
                                                UInt16.TryParse(groupValue.Substring(0, 4), year) Then
                                            previousGroup = "99999"
                                        Else
                                            ' The key is 65535 minus the year, padded to five
                                            ' digits: 1990 gives 63545 and 2000 gives 63535. Later
                                            ' decades therefore sort first.
                                            Dim key As UInt16 = CType(UInt16.MaxValue - year, UInt16)
                                            previousGroup = key.ToString("00000")
                                        End If
                                    Else
                                        ' year
                                        Dim year As UInt16
                                        ' A year must be exactly four characters that parse as a
                                        ' number. Otherwise it gets 99999, like an invalid decade.
                                        If groupValue.Length <> 4 OrElse Not _
                                                UInt16.TryParse(groupValue, year) Then
                                            previousGroup = "99999"
                                        Else
                                            Dim key As UInt16 = CType(UInt16.MaxValue - year, UInt16)
                                            previousGroup = key.ToString("00000")
                                        End If
                                    End If
                                Else
                                    ' For name-sorted group fields the artist-style comparable
                                    ' name decides the group order. Other fields sort by the raw
                                    ' value.
                                    previousGroup = If(groupNameSorted,
                                                       MediaFileComparer.GetComparableArtistName(groupValue), groupValue)
                                End If

                                ' The prefix becomes sort key, two spaces, a NUL and the raw group
                                ' value. Bucket detection and header titles later split the key at
                                ' the NUL characters.
                                sb.Length = 0
                                sb.Append(previousGroup)

                                sb.Append("  ")
                                sb.Append(ChrW(0))
                                sb.Append(groupValue)
                                previousGroup = sb.ToString()
                            End If

                            Dim values As String()
                            Dim albumUniqueId As String
                            Dim album As String
                            ' In album mode each file contributes at most one value, its album
                            ' unique id. albumFileLookup keeps the first file seen per id, and
                            ' later supplies the album name, artist, year and cover.
                            If effectiveDisplayField = TagCode.Album Then
                                If Not file.AlbumHasValue Then
                                    values = New String() {}
                                Else
                                    albumUniqueId = file.AlbumUniqueId.ToString()
                                    album = file(TagCode.Album)
                                    values = New String() {albumUniqueId}
                                    If Not albumFileLookup.ContainsKey(albumUniqueId) Then
                                        albumFileLookup.Add(albumUniqueId, file)
                                    End If
                                End If
                            Else
                                ' Album-count deduplication needs the album id in every other mode
                                ' too.
                                If showAlbumCount Then
                                    albumUniqueId = file.AlbumUniqueId.ToString()
                                End If

                                ' A file can hold several values (for example several artists), so
                                ' each becomes its own row entry.
                                values = file.GetTagValuesWithRoleStripped(Settings.DisplayField)

                                ' avoid duplicates
                                Dim count As Integer = 0
                                ' Removes case-insensitive repeats by shifting later values left
                                ' and trimming the tail. For example, [A, B, a]: at j = 2, "a"
                                ' matches "A", so count becomes 1 and the array is resized to [A,
                                ' B].
                                For j As Integer = values.Length - 1 To 1 Step -1
                                    For k As Integer = j - 1 To 0 Step -1
                                        If String.Compare(values(j), values(k), StringComparison.OrdinalIgnoreCase) = 0 Then
                                            count += 1
                                            Array.Copy(values, j + 1, values, j, values.Length - j - 1)
                                            Exit For
                                        End If
                                    Next
                                Next
                                If count > 0 Then
                                    Array.Resize(values, values.Length - count)
                                End If
                            End If

                            ' A file with no value is counted once under the empty key, prefixed
                            ' by its group when grouping is on.
                            If values.Length = 0 Then
                                ' Without album counts every file counts. With them, only the
                                ' first file of each album does.
                                If Not showAlbumCount OrElse retrieveArtistSet.Add(albumUniqueId) Then
                                    allItemCount += 1

                                    Dim key As String
                                    If Settings.GroupByField = TagCode.None Then
                                        key = emptyValueKey
                                    Else
                                        key = previousGroup & emptyValueKey
                                    End If
                                    Dim value As Integer
                                    If Not counts.TryGetValue(key, value) Then
                                        counts.Add(key, 1)
                                    Else
                                        counts(key) = value + 1
                                    End If
                                End If
                            Else
                                For j As Integer = 0 To values.Length - 1
                                    Dim value As String = values(j)

                                    ' Name-sorted or grouped values become composite keys:
                                    ' comparable form, two spaces, a NUL and the raw value.
                                    ' Sorting then follows the comparable form while the raw text
                                    ' stays after the NUL.
                                    If nameSorted OrElse Settings.GroupByField <> TagCode.None Then
                                        Dim comparableValue As String =
                                            If(Not nameSorted, value,
                                               If(isAlbum, MediaFileComparer.GetComparableAlbumName(album),
                                                  If(isComposer, MediaFileComparer.GetComparableComposerName(value),
                                                     MediaFileComparer.GetComparableArtistName(value))))

                                        ' Grouping puts the group prefix in front, so values of
                                        ' the same group sort next to each other.
                                        If Settings.GroupByField <> TagCode.None Then
                                            sb.Length = 0
                                            sb.Append(previousGroup)

                                            sb.Append("  ")
                                            sb.Append(ChrW(0))
                                            sb.Append(comparableValue)
                                            comparableValue = sb.ToString()
                                        End If

                                        ' Without grouping, a value whose comparable form is
                                        ' identical stays a plain key, with no separator.
                                        If Settings.GroupByField <> TagCode.None OrElse
                                                String.Compare(value, comparableValue, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                            sb.Length = 0
                                            sb.Append(comparableValue)
                                            sb.Append("  ")
                                            sb.Append(ChrW(0))
                                            sb.Append(value)
                                            value = sb.ToString()
                                        End If
                                    End If

                                    ' Only a file's first value adds to the All row total, so a
                                    ' track with three artists counts once there but once under
                                    ' each artist.
                                    If Not showAlbumCount OrElse retrieveArtistSet.Add(albumUniqueId & value) Then
                                        If j = 0 Then
                                            allItemCount += 1
                                        End If

                                        Dim count As Integer
                                        If Not counts.TryGetValue(value, count) Then
                                            counts.Add(value, 1)
                                        Else
                                            counts(value) = count + 1
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If

                ' One key per distinct counted value.
                Dim keys As String() = New String(counts.Count - 1) {}

                ' Sorting by count puts 999999 minus the count in front as six digits. A count of
                ' 12 gives 999987 and a count of 3 gives 999996, so larger counts sort first and
                ' ties fall back to the key text.
                If Not Settings.SortByCount Then
                    counts.Keys.CopyTo(keys, 0)
                Else
                    Dim pos As Integer = 0
                    For Each count As KeyValuePair(Of String, Integer) In counts
                        keys(pos) = (999999 - count.Value).ToString("000000") & count.Key
                        pos += 1
                    Next
                End If

                ' Sorted with the application's case-insensitive comparer. This order is final:
                ' headers are inserted at bucket changes within it.
                Parallel.Sort(keys, MusicBee.Settings.EnvironmentSettings.StringComparerCaseInsensitive)

                Dim sortedKeys As New List(Of Integer)()

                If keys.Length > 0 Then
                    ' With first-character grouping, a header position is recorded wherever the
                    ' character bucket of the sorted keys changes.
                    If Settings.GroupByFirstCharacter Then
                        Dim bucket As Char = ChrW(0)
                        For i As Integer = 0 To keys.Length - 1
                            Dim newBucket As Char = StringHelper.GetCharBucket(keys(i))
                            If newBucket <> bucket Then
                                bucket = newBucket
                                sortedKeys.Add(i)
                            End If
                        Next
                    ElseIf Settings.GroupByField <> TagCode.None Then
                        ' With field grouping, the bucket is everything before the first NUL,
                        ' which is the group sort key plus its two spaces.
                        Dim buffer As String = Nothing
                        For i As Integer = 0 To keys.Length - 1
                            Dim newBucket As String = keys(i).Substring(0, keys(i).IndexOf(ChrW(0)))
                            If String.Compare(newBucket, buffer, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                buffer = newBucket
                                sortedKeys.Add(i)
                            End If
                        Next
                    End If
                End If

                ' The sentinel keeps sortedKeys(j) valid after the last real header, because no
                ' key index can equal it.
                sortedKeys.Add(Integer.MaxValue)

                ' assemble final lists
                SyncLock drawingLock
                    ' The array size is keys plus headers plus the All row, minus one because VB
                    ' array bounds are inclusive. For example, 5 keys in 2 groups give 7 plus 1 =
                    ' 8 rows: All, H1, three values, H2, two values.
                    Dim count As Integer = counts.Count + (sortedKeys.Count - 1)
                    If Settings.DisableAllItemsRow Then count -= 1

                    listItems = New FilterListValue(count) {}
                    Dim j As Integer = 0, k As Integer = 0

                    If Not Settings.DisableAllItemsRow Then
                        listItems(0) = New FilterListValue(DirectCast(Nothing, String), allItemCount)
                        k = 1
                    End If

                    For i As Integer = 0 To keys.Length - 1
                        Dim value As String = keys(i)

                        ' Strips the six-digit count prefix, leaving the key under which counts
                        ' stored the value.
                        If Settings.SortByCount Then
                            value = value.Substring(6)
                        End If

                        ' At each recorded boundary a header row with count -1 goes in before the
                        ' value row.
                        If i = sortedKeys(j) Then
                            ' group title
                            If Settings.GroupByFirstCharacter Then
                                listItems(k) = New FilterListValue(CStr(StringHelper.GetCharBucket(value)), -1)
                            Else
                                ' The header keeps the key up to its second NUL, which is the
                                ' group's sort key, separator and raw group value, with trailing
                                ' spaces trimmed.
                                Dim pos As Integer = value.IndexOf(ChrW(0)) + 1
                                listItems(k) = New FilterListValue(
                                    value.Substring(0, value.IndexOf(ChrW(0), pos)).TrimEnd(), -1)
                            End If
                            k += 1

                            j += 1
                        End If

                        ' group item
                        listItems(k) = New FilterListValue(
                            If(i = 0 AndAlso value.Length = 0,
                               If(effectiveDisplayField = TagCode.Album, "", Localisation.EmptyValue),
                               value), counts(value))
                        k += 1
                    Next

                    ' The row count the grid draws from is updated while drawingLock is still
                    ' held.
                    ItemCount = listItems.Length
                End SyncLock
            End SyncLock
        End Sub

        ''' <summary>
        ''' Remembers whether pictures for visible rows should be fetched synchronously, then tells
        ''' the panel the row count and repaints. It does nothing before the first build.
        ''' </summary>
        Public Sub ShowPanel(Optional ByVal synchronousPictureRetrieve As Boolean = False)
            Me.synchronousPictureRetrieve = synchronousPictureRetrieve

            If listItems IsNot Nothing Then
                parentPanel.SetItems(listItems.Length)

                MyBase.Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Any running load or reload thread is aborted, and the new thread joins it first, so two
        ''' builds never write listItems at once.
        ''' </summary>
        Public Sub LoadFiles(ByVal sourceFiles As MediaFile(),
                             Optional ByVal completionHandler As MethodInvoker = Nothing)
            Dim previousThread As Thread = Nothing

            If loaderThread IsNot Nothing AndAlso loaderThread.IsAlive Then
                loaderThread.Abort()
                previousThread = loaderThread
            End If

            loaderThread = New Thread(New ThreadStart(
                Sub()
                    Try
                        If previousThread IsNot Nothing Then
                            previousThread.Join()
                        End If

                        ' Setting the files resets the grouping picture map, and a full build with
                        ' no inclusion mask follows.
                        SetSourceFiles(sourceFiles)

                        BuildPanel(Nothing)

                        ' The build runs off the UI thread, but ShowPanel and the completion
                        ' handler touch the control, so they are marshalled back.
                        MusicBeeApplication.Invoke(New MethodInvoker(
                            Sub()
                                ShowPanel()

                                If completionHandler IsNot Nothing Then
                                    completionHandler.Invoke()
                                End If
                            End Sub))
                    Catch ex As Exception
                        ' A failed build is logged and the list keeps its last state.
                        ErrorHandler.LogError(ex)
                    End Try
                End Sub))
            loaderThread.IsBackground = True
            loaderThread.Start()
        End Sub

        ''' <summary>
        ''' Rebuilds with the current mask on a background thread, then restores the previous
        ''' selected value and scroll position on the UI thread.
        ''' </summary>
        Public Sub Reload(Optional ByVal synchronousPictureRetrieve As Boolean = False)
            Dim savedTopIndex As Integer = TopIndex
            Dim savedSelectedValue As String = SelectedValue

            Dim rebuildStrings As New ThreadStart(
                Sub()
                    Try
                        BuildPanel(included)

                        MusicBeeApplication.Invoke(New MethodInvoker(
                            Sub()
                                ShowPanel(synchronousPictureRetrieve)

                                ' Reselects by value because the row indexes may have moved. If
                                ' the value is gone, the closest following row is chosen, and the
                                ' parent is told the selection changed.
                                Me.SelectedValue = savedSelectedValue
                                If String.Compare(Me.SelectedValue, savedSelectedValue,
                                                  StringComparison.OrdinalIgnoreCase) <> 0 Then
                                    parentPanel.OnGridSelectedIndexChanged(
                                        New MusicBee.Controls.SelectedIndexChangedEventArgs(False))
                                End If
                                EnsureVisible(savedTopIndex)
                            End Sub))
                    Catch ex As Exception
                        ErrorHandler.LogError(ex)
                    End Try
                End Sub)

            ' A request made while a load or reload thread is alive is not queued; that running
            ' thread's result stands.
            If loaderThread Is Nothing OrElse Not loaderThread.IsAlive Then
                loaderThread = New Thread(rebuildStrings)
                loaderThread.IsBackground = True
                loaderThread.Start()
            End If
        End Sub

        ''' <summary>
        ''' Nothing happens before files are set. A Nothing list means everything may have changed.
        ''' </summary>
        Public Sub RefreshFiles(ByVal files As IList(Of MediaFile))
            If sourceFiles Is Nothing Then Exit Sub

            If files Is Nothing Then
                ' Marks the grouping picture map stale so the next missed lookup rebuilds it.
                cachedPictureGroupingDirtyTimestamp = DateTime.UtcNow.Ticks
                Reload(True)
                Exit Sub
            End If

            ' The refreshed files' unique ids go into a set, so each source file is checked in
            ' constant time.
            Dim selectedUniqueIds As New HashSet(Of Long)()
            For i As Integer = 0 To files.Count - 1
                selectedUniqueIds.Add(files(i).UniqueIdentifier)
            Next

            ' One matching file is enough for a full reload with synchronous pictures.
            For i As Integer = sourceFiles.Length - 1 To 0 Step -1
                If selectedUniqueIds.Contains(sourceFiles(i).UniqueIdentifier) Then
                    cachedPictureGroupingDirtyTimestamp = DateTime.UtcNow.Ticks
                    Reload(True)
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' One picture per row, so a row is its own picture row.
        ''' </summary>
        Protected Overrides Function GetPictureTopRowIndex(ByVal rowIndex As Integer) As Integer
            Return rowIndex
        End Function

        ''' <summary>
        ''' The picture sits 4 scaled pixels right and 3 down from the row's top-left corner.
        ''' </summary>
        Protected Overrides ReadOnly Property PictureLocation(ByVal pictureTopRowIndex As Integer) As Point
            Get
                Dim loc As Point = ItemBounds(pictureTopRowIndex).Location
                loc.X += Display.DpiScaledPx(4)
                loc.Y += Display.DpiScaledPx(3)
                Return loc
            End Get
        End Property

        ''' <summary>
        ''' With striping off, every row reports as alternate, so all rows share one colour. With it
        ''' on, odd rows are alternate.
        ''' </summary>
        Protected Overrides Function IsAlternateRow(ByVal rowIndex As Integer) As Boolean
            Return If(Not allowAlternateRowColors, True, (rowIndex Mod 2 = 1))
        End Function

        ''' <summary>
        ''' Negative indexes are never selectable. Headers are unselectable only with
        ''' first-character grouping; field-group headers can be selected and filter by the group-by
        ''' field.
        ''' </summary>
        Public Overrides Function IsRowSelectable(ByVal rowIndex As Integer) As Boolean
            If rowIndex < 0 Then Return False

            If Not Settings.GroupByFirstCharacter Then
                Return True
            Else
                Return Not listItems(rowIndex).IsGroupingSeparator
            End If
        End Function

        ''' <summary>
        ''' Painting waits for any running BuildPanel, so it never reads listItems while the build
        ''' is rebuilding them.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            SyncLock buildLock
                MyBase.OnPaint(e)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Group header rows get no picture in either grouping mode.
        ''' </summary>
        Protected Overrides Function IsDrawPictureAllowed(ByVal pictureTopRowIndex As Integer) As Boolean
            If Settings.GroupByFirstCharacter OrElse Settings.GroupByField <> TagCode.None Then
                Return Not listItems(pictureTopRowIndex).IsGroupingSeparator
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Draws the row's first picture state. A picture is fetched right away only in synchronous
        ''' mode and only for rows on screen. Otherwise a placeholder is drawn and False is
        ''' returned, leaving the fetch to OnRetrievePicture.
        ''' </summary>
        Protected Overrides Function OnTryRetrievePicture(ByVal pictureTopRowIndex As Integer,
                                                          ByVal picture As VirtualListViewGrid.CachedPicture,
                                                          ByVal visibleStartIndex As Integer,
                                                          ByVal visibleEndIndex As Integer) As Boolean
            Dim cachedImage As Bitmap = Nothing, ready As Boolean
            ' Synchronous retrieval is meant for the first screen after ShowPanel(True) or a crop
            ' change.
            If synchronousPictureRetrieve AndAlso pictureTopRowIndex >= visibleStartIndex AndAlso pictureTopRowIndex <= visibleEndIndex Then
                ready = TryGetCachedPicture(pictureTopRowIndex, cachedImage)
            Else
                cachedImage = Nothing
                ready = False

                ' Once a row past the visible end is asked for, synchronous mode switches off, so
                ' scrolling later never blocks on fetches.
                If pictureTopRowIndex > visibleEndIndex Then
                    synchronousPictureRetrieve = False
                End If
            End If

            ' set initial state
            picture.Image.SetImage(
                Sub(g)
                    Dim targetRect As New Rectangle(New Point(0, 0), targetPictureSize)

                    ' The placeholder depends on the field: an unknown-album icon, the artist or
                    ' genre placeholder bitmaps, a plain fill for podcasts, nothing for playlists,
                    ' and the genre placeholder for any other field.
                    Select Case effectiveDisplayField
                        Case TagCode.Album
                            If cachedImage Is Nothing Then
                                ' no cover art
                                ImageGenerator.DrawUnknownAlbumThumbIcon(g, targetRect, Colors.Default)
                            End If
                        Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.OriginalArtist
                            If cachedImage Is Nothing Then
                                ' unknown artist
                                SyncLock cachedArtistImage(imagesIndex)
                                    g.DrawImage(cachedArtistImage(imagesIndex), targetRect.Location)
                                End SyncLock
                            End If
                        Case TagCode.Genre, TagCode.GenreCategory, TagCode.Grouping
                            If cachedImage Is Nothing Then
                                ' unknown genre
                                SyncLock cachedGenreImage(imagesIndex)
                                    g.DrawImage(cachedGenreImage(imagesIndex), targetRect.Location)
                                End SyncLock
                            End If
                        Case TagCode.PodcastSubscription
                            g.Clear(RowColors.Default.BackColor)
                        Case TagCode.Playlists
                        Case Else
                            ' unknown thumb
                            SyncLock cachedGenreImage(imagesIndex)
                                g.DrawImage(cachedGenreImage(imagesIndex), targetRect.Location)
                            End SyncLock
                    End Select

                    ' A fetched picture replaces the placeholder. DrawScaledPicture disposes it,
                    ' except in podcast mode.
                    If cachedImage IsNot Nothing Then
                        g.Clear(RowColors.Default.BackColor)
                        DrawScaledPicture(g, cachedImage, targetRect)
                    End If

                    ' Marked finished only when the synchronous fetch finished, so rows still
                    ' pending are retried.
                    If ready Then
                        ' update state
                        picture.ArtworkBounds.Size = targetPictureSize
                        picture.Ready = True
                    End If
                End Sub)

            Return ready
        End Function

        Protected Overrides Function OnRetrievePicture(ByVal pictureTopRowIndex As Integer,
                                                       ByVal picture As VirtualListViewGrid.CachedPicture) As Boolean
            ' SetImage starts from a cleared surface, so it runs only for a found picture: the
            ' placeholder OnTryRetrievePicture drew stays otherwise.
            Dim cachedImage As Bitmap = Nothing
            If TryGetCachedPicture(pictureTopRowIndex, cachedImage) AndAlso cachedImage IsNot Nothing Then
                picture.Image.SetImage(
                    Sub(g)
                        Dim targetRect As New Rectangle(New Point(0, 0), targetPictureSize)
                        g.Clear(RowColors.Default.BackColor)
                        DrawScaledPicture(g, cachedImage, targetRect)
                    End Sub)
            End If

            ' update state
            picture.ArtworkBounds.Size = targetPictureSize
            picture.Ready = True

            Return True
        End Function

        ''' <summary>
        ''' Finds the source bitmap for a row. True means the lookup is finished, whether or not an
        ''' image was found. False means no image yet: playlists, or an artist picture handed to the
        ''' background workers.
        ''' </summary>
        Private Function TryGetCachedPicture(ByVal pictureTopRowIndex As Integer,
                                             ByRef sourceImage As Bitmap) As Boolean
            sourceImage = Nothing

            Select Case effectiveDisplayField
                Case TagCode.Album
                    If listItems IsNot Nothing Then
                        ' Header rows are finished with no image.
                        If listItems(pictureTopRowIndex).IsGroupingSeparator Then
                            Return True
                        Else
                            Dim file As MediaFile = Nothing
                            Dim displayValue As String = listItems(pictureTopRowIndex).DisplayValue
                            If displayValue IsNot Nothing Then
                                albumFileLookup.TryGetValue(displayValue, file)
                            End If

                            ' Album rows hold the album id as their display value. No image is
                            ' used when the id has no file, or when that file has no album value
                            ' and the row counts more than one item.
                            If file Is Nothing OrElse (Not file.AlbumHasValue AndAlso
                                                       listItems(pictureTopRowIndex).Count <> 1) Then
                                sourceImage = Nothing
                            Else
                                sourceImage = AlbumArtworkManager.ThumbCache.GetPicture(file, PictureSize.Small)
                            End If
                        End If
                    End If
                    Return True
                Case TagCode.AlbumArtist, TagCode.Artist, TagCode.Composer, TagCode.OriginalArtist
                    If listItems IsNot Nothing Then
                        If listItems(pictureTopRowIndex).IsGroupingSeparator Then
                            Return True
                        Else
                            Dim displayValue As String = listItems(pictureTopRowIndex).DisplayValue

                            ' With artist pictures disabled, person rows show the picture of a
                            ' file from the same group or value instead.
                            If Not MusicBee.Settings.PanelConfiguration.ThumbBrowser.AllowArtistPictures Then
                                sourceImage = GetCachedGroupingPicture(If(
                                    Settings.GroupByField = TagCode.None, displayValue,
                                    listItems(pictureTopRowIndex).GroupByDisplayValue))
                                Return sourceImage IsNot Nothing
                            ElseIf displayValue IsNot Nothing _
                                    AndAlso displayValue <> Localisation.EmptyValue Then
                                ' The compilation artist name gets an artist picture only if the
                                ' user saved one for it. Otherwise the row finishes with no image
                                ' and keeps its placeholder.
                                If String.Compare(displayValue, MusicBee.Settings.AlbumGroupingOptions.CompilationValue,
                                                  StringComparison.OrdinalIgnoreCase) <> 0 OrElse
                                        ArtistManager.ThumbCache.IsUserPictureSaved(
                                            MusicBee.Settings.AlbumGroupingOptions.CompilationValue) Then
                                    Dim success As Boolean = ArtistManager.ThumbCache.TryGetPicture(
                                        displayValue, sourceImage)
                                    If sourceImage IsNot Nothing Then
                                        Return True
                                    Else
                                        sourceImage = GetCachedGroupingPicture(If(
                                            Settings.GroupByField = TagCode.None, displayValue,
                                            listItems(pictureTopRowIndex).GroupByDisplayValue))

                                        ' A cache miss that was not a definite failure is queued
                                        ' by row index for the background workers. Meanwhile the
                                        ' group picture, if any, is shown.
                                        If Not success Then
                                            SyncLock retrieveArtists
                                                retrieveArtists.Add(New KeyValuePair(Of Integer, String)(
                                                                        pictureTopRowIndex, displayValue))

                                                ' At most MaxArtistThreads workers run. The count is
                                                ' checked and raised inside the queue lock, and a
                                                ' worker lowers it inside the same lock before
                                                ' exiting, so no queued request is left without a
                                                ' worker.
                                                If retrieveArtistsThreadCount < MaxArtistThreads Then
                                                    Interlocked.Increment(retrieveArtistsThreadCount)
                                                    Task.Factory.StartNew(
                                                        New Action(AddressOf RetrieveArtistPictures))
                                                End If
                                            End SyncLock
                                        End If

                                        Return (sourceImage IsNot Nothing)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    Return True
                ' The row's podcast tag holds the subscription id. An unknown subscription falls
                ' back to the gallery's feed icon.
                Case TagCode.PodcastSubscription
                    Dim podcast As Subscription =
                        SubscriptionManager.GetSubscription(
                            CInt(sourceFiles(pictureTopRowIndex)(TagCode.PodcastSubscription)))
                    If podcast Is Nothing Then
                        sourceImage = ImageGallery.RssFeed
                    Else
                        sourceImage = podcast.Artwork
                    End If
                    Return True
                ' Playlists never show pictures.
                Case TagCode.Playlists
                    Return False
                Case Else
                    ' Row 0 is skipped; other rows look up by value, or by group value when
                    ' grouping. Lookup failures leave the row with no picture.
                    If pictureTopRowIndex > 0 AndAlso listItems IsNot Nothing Then
                        Try
                            sourceImage = GetCachedGroupingPicture(
                                If(Settings.GroupByField = TagCode.None, listItems(pictureTopRowIndex).DisplayValue,
                                   listItems(pictureTopRowIndex).GroupByDisplayValue))
                        Catch
                        End Try
                    End If
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Returns a fresh bitmap for a value or group, or Nothing. Genre-type fields first look
        ''' for a bundled JPEG named after the key. Otherwise it uses a map from value to a
        ''' representative file with artwork. All of this runs under one lock, because pictures may
        ''' be looked up from several threads.
        ''' </summary>
        Private Function GetCachedGroupingPicture(ByVal key As String) As Bitmap
            If key Is Nothing Then
                key = ""
            End If

            SyncLock cachedPictureGroupingLock
                Select Case effectiveDisplayField
                    Case TagCode.Genre, TagCode.GenreCategory
                        ' The genre icon folder is scanned on first use, and the set is shared by
                        ' every grid afterwards.
                        If cachedGenrePictureUrls Is Nothing Then
                            cachedGenrePictureUrls = New HashSet(Of Url)(UrlComparer.OrdinalIgnoreCase)

                            Using enumerator As IEnumerator(Of Url) = Win32.NativeIO.Directory.EnumerateUrls(
                                FolderLocation.BuildPath(MusicBee.Settings.EnvironmentSettings.StartupPath, "icons\Genres"),
                                "*.jpg", Win32.DirectorySearchOption.TopDirectoryOnly, False).GetEnumerator()

                                While enumerator.MoveNext()
                                    Dim genreUrl As Url = enumerator.Current

                                    cachedGenrePictureUrls.Add(genreUrl)
                                End While
                            End Using
                        End If

                        ' The key is turned into a file name; an empty key maps to Unknown.jpg. A
                        ' hit loads a new bitmap, which the caller disposes.
                        Dim genrePictureUrl As Url =
                                FileLocation.BuildUrl(CType(MusicBee.Settings.EnvironmentSettings.StartupPath, FolderLocation),
                                                      "icons\Genres",
                                                      If(String.IsNullOrEmpty(key), "Unknown",
                                                         FileLocation.GetLocalFilename(key)) & ".jpg")
                        If cachedGenrePictureUrls.Contains(genrePictureUrl) Then
                            Return ImagingHelper.CreateBitmapFromFile(genrePictureUrl)
                        End If
                End Select

                ' build group => file dictionary
                If cachedPictureGroupingDisplayTagCode <> effectiveDisplayField _
                        OrElse cachedPictureGroupingGroupByTagCode <> Settings.GroupByField Then
                    ' The map is rebuilt whenever the display or group-by field differs from the
                    ' one it was built for. SetSourceFiles forces this by resetting the display
                    ' code.
                    cachedPictureGroupingDisplayTagCode = effectiveDisplayField
                    cachedPictureGroupingGroupByTagCode = Settings.GroupByField

                    cachedPictureGroupingFiles = New Dictionary(Of String, MediaFile)(StringComparer.OrdinalIgnoreCase)

                    Dim displayedTag As TagCode = Settings.DisplayField
                    Dim fallbackFiles As New Dictionary(Of String, MediaFile)()
                    Try
                        Dim groupByValue As String = Nothing
                        For Each sourceFile As MediaFile In sourceFiles
                            ' Only library media files that have artwork are used, so every mapped
                            ' file can supply a picture.
                            If sourceFile.IsMediaFile AndAlso sourceFile.IsInAnyLibrary AndAlso sourceFile.Artwork.Count > 0 Then
                                Dim values As String() = sourceFile.GetTagValuesWithRoleStripped(displayedTag)
                                If Settings.GroupByField <> TagCode.None Then
                                    groupByValue = sourceFile(Settings.GroupByField)
                                End If

                                ' Files with no value, or a single empty value, map to the
                                ' empty-value placeholder; the first such file wins.
                                If values.Length = 0 OrElse (values.Length = 1 AndAlso values(0).Length = 0) Then
                                    If Not cachedPictureGroupingFiles.ContainsKey(Localisation.EmptyValue) Then
                                        cachedPictureGroupingFiles.Add(Localisation.EmptyValue, sourceFile)
                                    End If
                                Else
                                    For i As Integer = 0 To values.Length - 1
                                        Dim value As String = values(i)

                                        ' When grouping, the key is the raw group value followed
                                        ' directly by the value, with no separator.
                                        If groupByValue IsNot Nothing Then
                                            value = groupByValue & value
                                        End If

                                        If i = 0 Then
                                            ' the first value for each track sets the initial picture
                                            Dim existingFile As MediaFile = Nothing
                                            If Not cachedPictureGroupingFiles.TryGetValue(value, existingFile) Then
                                                cachedPictureGroupingFiles.Add(value, sourceFile)
                                            Else
                                                If existingFile.TrackNo <> 1 _
                                                        AndAlso sourceFile.TrackNo = 1 Then
                                                    ' if a file is track 1, replace any existing non-track 1
                                                    '  file for a preferable picture
                                                    cachedPictureGroupingFiles(value) = sourceFile
                                                End If
                                            End If
                                        Else
                                            ' 2nd+ values are added as fallbacks
                                            Dim existingFile As MediaFile = Nothing
                                            If Not fallbackFiles.TryGetValue(value, existingFile) Then
                                                fallbackFiles.Add(value, sourceFile)
                                            Else
                                                If existingFile.TrackNo <> 1 _
                                                        AndAlso sourceFile.TrackNo = 1 Then
                                                    ' if a file is track 1, replace any existing non-track 1
                                                    '  file for a preferable picture
                                                    fallbackFiles(value) = sourceFile
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                    ' Fallbacks fill only the keys no first value claimed, so a value seen only as
                    ' a second artist still gets a picture.
                    For Each kvp As KeyValuePair(Of String, MediaFile) In fallbackFiles
                        If Not cachedPictureGroupingFiles.ContainsKey(kvp.Key) Then
                            cachedPictureGroupingFiles.Add(kvp.Key, kvp.Value)
                        End If
                    Next

                    ' Records when the map was built, for comparison with the dirty time that
                    ' RefreshFiles sets.
                    cachedPictureGroupingBuiltTimestamp = DateTime.UtcNow.Ticks
                End If

                Dim file As MediaFile = Nothing
                ' A miss returns Nothing unless files changed after the build. In that case the
                ' map is rebuilt once and the lookup repeated. Setting the dirty time to 0 ensures
                ' the repeat cannot rebuild again.
                If Not cachedPictureGroupingFiles.TryGetValue(key, file) Then
                    If cachedPictureGroupingDirtyTimestamp <= cachedPictureGroupingBuiltTimestamp Then
                        Return Nothing
                    Else
                        ' files were updated since cache built; rebuild cache
                        cachedPictureGroupingDisplayTagCode = TagCode.None
                        cachedPictureGroupingDirtyTimestamp = 0
                        Return GetCachedGroupingPicture(key)
                    End If
                End If

                ' The small cached thumbnail is preferred. Otherwise the file's primary picture is
                ' loaded and converted.
                If AlbumArtworkManager.ThumbCache.IsPictureCached(file, PictureSize.Small) Then
                    Return AlbumArtworkManager.ThumbCache.GetPicture(file, PictureSize.Small)
                Else
                    Dim coverArt As Win32.SynchronisedBitmap = AlbumArtworkManager.FindPrimaryPicture(file)
                    Return If(coverArt Is Nothing, Nothing, coverArt.ToBitmap)
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Draws the image scaled into rect, with the grid's crop shape and a translucent border,
        ''' then disposes the source. Podcast artwork comes from the subscription or the gallery, so
        ''' it is not disposed here.
        ''' </summary>
        Private Sub DrawScaledPicture(ByVal g As Graphics, ByVal sourceImage As Bitmap, ByVal rect As Rectangle)
            Try
                ImageGenerator.DrawPicture(g, sourceImage, rect, cropToCircle, Colors.Default.BackColor,
                                           Color.FromArgb(175, Colors.Default(0.2)), Nothing, Nothing, 0)
                g.SmoothingMode = SmoothingMode.None
            Finally
                If effectiveDisplayField <> TagCode.PodcastSubscription Then
                    sourceImage.Dispose()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' For the selected row in circle mode, the corners outside the circle are painted in the
        ''' highlight colours, or lowlight when unfocused, so the round picture blends with the
        ''' selection.
        ''' </summary>
        Protected Overrides Sub OnAfterDrawPicture(ByVal g As Graphics, ByVal pt As Point, ByVal drawRowIndex As Integer)
            If cropToCircle Then
                If drawRowIndex = SelectedIndex Then
                    Dim el As ColorElement = If(Not Focused, Colors.Lowlight,
                                                Colors.Highlight)
                    ImageGenerator.DrawCropToCircleMask(g, pt, targetPictureSize, el.BackColor, el.BackColor2)
                End If
            End If
        End Sub

        Public Overrides ReadOnly Property SubItemText(ByVal itemIndex As Integer, ByVal colIndex As Integer) As String
            Get
                Return GetDisplayValue(itemIndex)
            End Get
        End Property

        ''' <summary>
        ''' Row 0 has no cell text, because the All row is drawn by OnDrawSubItem. Album rows store
        ''' the album id, so the name comes from albumFileLookup; an unknown id gives "".
        ''' </summary>
        Private Function GetDisplayValue(ByVal itemIndex As Integer) As String
            If itemIndex <= 0 Then Return ""

            If effectiveDisplayField <> TagCode.Album Then
                Return If(itemIndex >= listItems.Length, "",
                          listItems(itemIndex).DisplayValue)
            Else
                ' album
                If itemIndex >= listItems.Length Then
                    Return ""
                Else
                    Dim file As MediaFile = Nothing
                    If Not albumFileLookup.TryGetValue(listItems(itemIndex).DisplayValue, file) Then
                        Return ""
                    Else
                        Return file(TagCode.Album)
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Used by type-ahead search. Row 0 and indexes past the end give "".
        ''' </summary>
        Private Function GetComparableDisplayValue(ByVal itemIndex As Integer) As String
            If itemIndex <= 0 Then Return ""

            Return If(itemIndex >= listItems.Length, "",
                      listItems(itemIndex).ComparableValue)
        End Function

        ''' <summary>
        ''' Draws group header rows itself, in a larger bold font, with a fade line under the title.
        ''' All other rows go to the base drawing.
        ''' </summary>
        Protected Overrides Sub OnDrawItem(ByVal g As Graphics, ByVal rowIndex As Integer,
                                           ByVal columnsBounds As Rectangle,
                                           ByVal columnStartIndex As Integer, ByVal columnEndIndex As Integer,
                                           ByVal fillBrush As SolidBrush, ByVal state As ControlElementState,
                                           ByVal rightPaddingBounds As Rectangle)
            If Settings.GroupByFirstCharacter OrElse
                    Settings.GroupByField <> TagCode.None Then
                If rowIndex < listItems.Length AndAlso listItems(rowIndex).IsGroupingSeparator Then
                    Dim groupFont As Font = If(Settings.DisableArtwork, Fonts.Bold,
                                               If(MusicBee.Settings.PanelConfiguration.ThumbBrowser.PictureSize =
                                                  PictureSize.Small, Fonts.BigBold, Fonts.Big2Bold))

                    Dim el As ColorElement
                    ' Headers use the panel's selection colours when selected, and otherwise the
                    ' normal or alternate row colours.
                    Select Case state
                        Case ControlElementState.LowLight
                            el = parentPanel.RowColors.Lowlight
                        Case ControlElementState.Highlight
                            el = parentPanel.RowColors.Highlight
                        Case Else
                            el = If(Not IsAlternateRow(rowIndex), parentPanel.RowColors.Default,
                                    parentPanel.AlternateRowColors.Default)
                    End Select

                    el.FillRectangle(g, columnsBounds)

                    Dim fontHeight As Integer = Display.GetFontHeight(groupFont)
                    If Settings.DisableArtwork AndAlso Settings.GroupByField <> TagCode.None Then
                        columnsBounds.X += Display.DpiScaledPx(3)
                        columnsBounds.Width -= Display.DpiScaledPx(3)
                    End If
                    ' The title's bottom edge sits 2 scaled pixels above the row bottom in text
                    ' mode, 5 with small pictures and 8 with larger ones, leaving room for the
                    ' fade line below it.
                    columnsBounds.Y = columnsBounds.Bottom - fontHeight -
                                      Display.DpiScaledPx(If(Settings.DisableArtwork, 2,
                                                             If(MusicBee.Settings.PanelConfiguration.ThumbBrowser.PictureSize =
                                                                PictureSize.Small, 5, 8)))
                    columnsBounds.Height = fontHeight

                    Dim groupText As String = listItems(rowIndex).DisplayValue
                    ' An empty group title is drawn as the unknown text for the group-by field.
                    el.DrawText(g, If(groupText.Length = 0, StringHelper.GetUnknownText(Settings.GroupByField), groupText),
                                groupFont, columnsBounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard,
                                MusicBee.TextTrimStyle.Clip, 1.0)
                    columnsBounds.Y += fontHeight + 1
                    ImageGenerator.DrawFadeLine(g, New Point(columnsBounds.X + Display.DpiScaledPx(3), columnsBounds.Y),
                                                el(0.2), New Point(columnsBounds.Right - 1, columnsBounds.Y), el.BackColor)
                    Return
                End If
            End If

            MyBase.OnDrawItem(g, rowIndex, columnsBounds, columnStartIndex, columnEndIndex, fillBrush, state,
                              rightPaddingBounds)
        End Sub

        ''' <summary>
        ''' Draws a row's text. Playlists get one line. Podcasts get a title, a new-download badge
        ''' and a description. Other modes get the value beside the picture and a smaller count line
        ''' below. Any exception is discarded so drawing can go on.
        ''' </summary>
        Protected Overrides Sub OnDrawSubItem(ByVal g As Graphics, ByVal rowIndex As Integer,
                                              ByVal colIndex As Integer, ByVal columnBounds As Rectangle,
                                              ByVal alignment As ContentAlignment, ByVal surface As ColorElement,
                                              ByVal state As ControlElementState)
            Try
                Dim textAlignment As ContentAlignment = ContentAlignment.TopLeft

                Dim baseTextBounds As Rectangle = columnBounds
                Select Case effectiveDisplayField
                    ' Playlist rows map one-to-one to sourceFiles, so the text comes straight from
                    ' the file's Playlists tag.
                    Case TagCode.Playlists
                        surface.DrawText(g, sourceFiles(rowIndex)(TagCode.Playlists), Fonts.Default, columnBounds,
                                         ContentAlignment.MiddleLeft, TextPaddingStyle.LeftAndRight,
                                         MusicBee.TextTrimStyle.EndEllipsis, 1)
                    ' With podcast artwork hidden, the text starts near the left edge and is
                    ' centred vertically. Otherwise it starts 9 scaled pixels right of the
                    ' picture.
                    Case TagCode.PodcastSubscription
                        If MusicBee.Settings.PanelConfiguration.PodcastsPanel.HideArtwork Then
                            textAlignment = ContentAlignment.MiddleLeft

                            baseTextBounds.X += Display.DpiScaledPx(4)
                            baseTextBounds.Y -= Display.DpiScaledPx(1)
                            baseTextBounds.Width -= Display.DpiScaledPx(4)
                        Else
                            baseTextBounds.X += targetPictureSize.Width + Display.DpiScaledPx(9)
                            baseTextBounds.Width -= targetPictureSize.Width + Display.DpiScaledPx(9)
                        End If

                        Dim subInfo As Subscription =
                                SubscriptionManager.GetSubscription(
                                    CInt(sourceFiles(rowIndex)(TagCode.PodcastSubscription)))

                        ' A subscription id of -1 never shows a badge.
                        Dim newDownloadCount As Integer =
                                If(subInfo.SubscriptionId = -1, 0, subInfo.NewDownloadedCount)

                        baseTextBounds.Y += 1 + Display.DpiScaledPx(2)

                        Dim countBounds As New Rectangle()
                        ' The badge is one font height wide plus 6 scaled pixels below 100
                        ' downloads. From 100 it is the font height plus 6 pixels per digit after
                        ' the first, so 250 has 3 digits, 2 extra, 12 pixels.
                        countBounds.Size = New Size(Display.DefaultFontHeight +
                                                    If(newDownloadCount < 100, Display.DpiScaledPx(6),
                                                       CInt(Math.Truncate(Math.Log10(newDownloadCount))) *
                                                       Display.DpiScaledPx(6)),
                                                    Display.DefaultFontHeight)
                        ' The badge is right-aligned, 3 scaled pixels from the client edge, on the
                        ' title line.
                        countBounds.Location = New Point(DirectCast(Me, MusicBee.Controls.Panel).ClientSize.Width -
                                                         countBounds.Width - Display.DpiScaledPx(3),
                                                         baseTextBounds.Y)

                        ' The title is narrowed by the badge width plus its gap only when there is
                        ' a badge.
                        Dim titleBounds As New Rectangle(baseTextBounds.X, baseTextBounds.Y,
                                                         DirectCast(Me, MusicBee.Controls.Panel).ClientSize.Width -
                                                         If(newDownloadCount = 0, 0, countBounds.Width +
                                                            Display.DpiScaledPx(3)) - baseTextBounds.X,
                                                         Display.DefaultFontHeight)

                        If newDownloadCount > 0 Then
                            Dim el As ColorElement =
                                    MusicBee.Settings.CurrentTheme.Colors.Controls.SubscriptionCounter
                            ' If the theme leaves the counter colours empty, the row's text colour
                            ' and a 0.2 tint are used.
                            If el.BackColor.IsEmpty Then
                                el.ForeColor = surface.ForeColor
                                el.BackColor = Colors.Default(0.2)
                            End If
                            el.FillRectangle(g, countBounds)
                            el.DrawText(g, newDownloadCount.ToString(), Fonts.Bold, countBounds,
                                        ContentAlignment.MiddleCenter, TextPaddingStyle.Standard,
                                        MusicBee.TextTrimStyle.Clip, 1)
                        End If

                        surface.DrawText(g, subInfo.Name, Fonts.Default, titleBounds, ContentAlignment.MiddleLeft,
                                         TextPaddingStyle.Standard, MusicBee.TextTrimStyle.EndEllipsis, 1)

                        ' The description takes two small-font lines under the title, word-wrapped
                        ' across the full width right of the picture.
                        If Not MusicBee.Settings.PanelConfiguration.PodcastsPanel.HideArtwork Then
                            titleBounds.X += Display.DpiScaledPx(1)
                            titleBounds.Width = DirectCast(Me, MusicBee.Controls.Panel).ClientSize.Width - baseTextBounds.X
                            titleBounds.Y += Display.DefaultFontHeight
                            titleBounds.Height = Display.SmallFontHeight * 2

                            TextRendering.DrawText(g, subInfo.Description, Fonts.Small,
                                                   If(Not surface.ForeColor2.IsEmpty, surface.ForeColor2,
                                                      surface(If(Not surface.IsDark(ColorComponent.Background),
                                                                 0.45, 0.85))), titleBounds,
                                                   ContentAlignment.TopLeft, TextPaddingStyle.Standard,
                                                   MusicBee.TextTrimStyle.WordBreak)
                        End If
                    ' The text starts 9 scaled pixels right of the picture, so OnMouseHover must
                    ' use the same offset.
                    Case Else
                        baseTextBounds.X += targetPictureSize.Width + Display.DpiScaledPx(9)
                        baseTextBounds.Width -= targetPictureSize.Width + Display.DpiScaledPx(9)

                        If Settings.DisableArtwork Then
                            textAlignment = ContentAlignment.MiddleLeft
                        Else
                            ' With pictures, the main and secondary lines are centred on the
                            ' picture. With a 53-pixel picture and 15- and 12-pixel fonts, the
                            ' offset is (53 - 15 - 12) \ 2 - 1 = 12.
                            baseTextBounds.Y += ((targetPictureSize.Height - Display.DefaultFontHeight -
                                                  Display.SmallFontHeight) \ 2 - 1)
                        End If

                        Dim secondaryTextBounds As Rectangle = baseTextBounds
                        secondaryTextBounds.X += Display.DpiScaledPx(1)
                        secondaryTextBounds.Y += Display.DefaultFontHeight
                        secondaryTextBounds.Height = Display.SmallFontHeight

                        If listItems Is Nothing Then
                            Exit Try
                        End If

                        Dim mainResult As String, additional As String
                        ' The All row shows a field-specific total label and the summed count. In
                        ' text mode with grouping it starts at the left edge instead of the
                        ' indented value column.
                        If rowIndex = 0 AndAlso Not Settings.DisableAllItemsRow Then
                            If Settings.DisableArtwork AndAlso
                                    Settings.GroupByField <> TagCode.None Then
                                baseTextBounds.X = Display.DpiScaledPx(3)
                            End If

                            additional = StringHelper.GetCountPrompt(If(showAlbumCount, ItemType.Album, ItemType.Track),
                                                                     listItems(rowIndex).Count)

                            Select Case effectiveDisplayField
                                Case TagCode.AlbumArtist, TagCode.Artist, TagCode.OriginalArtist
                                    mainResult = Localisation.GetTranslation("Main.msg.AllArtist", "All Artists")
                                Case TagCode.Composer
                                    mainResult = Localisation.GetTranslation("Main.msg.AllComps", "All Composers")
                                Case TagCode.Album
                                    mainResult = Localisation.GetTranslation("Main.msg.AllAlbum", "All Albums")
                                Case TagCode.Genre, TagCode.GenreCategory
                                    mainResult = Localisation.GetTranslation("Main.msg.AllGenre", "All Genres")
                                Case TagCode.Grouping
                                    mainResult = Localisation.GetTranslation("Main.msg.AllGroup", "All Groupings")
                                Case Else
                                    ' For other fields the generic label is used with its count
                                    ' placeholder removed.
                                    mainResult = Localisation.GetTranslation("Main.msg.Al({", "All  ({0})").Replace("({0})", "")
                            End Select
                        Else
                            If Settings.DisableArtwork AndAlso
                                    Settings.GroupByField <> TagCode.None Then
                                ' In text mode with grouping, value rows are indented 5 scaled
                                ' pixels under their header.
                                baseTextBounds.X += Display.DpiScaledPx(5)
                                baseTextBounds.Width -= Display.DpiScaledPx(5)
                            End If

                            mainResult = listItems(rowIndex).DisplayValue

                            additional = StringHelper.GetCountPrompt(If(showAlbumCount, ItemType.Album, ItemType.Track),
                                                                     listItems(rowIndex).Count)
                            ' Album rows hold an album id. It is shown as the album name, with the
                            ' album artist and year as the second line, or as the empty-value text
                            ' when unknown.
                            If effectiveDisplayField = TagCode.Album Then
                                Dim file As MediaFile = Nothing
                                If Not albumFileLookup.TryGetValue(mainResult, file) Then
                                    mainResult = Localisation.EmptyValue
                                Else
                                    mainResult = file(TagCode.Album)
                                    Dim yearOnly As String = file.YearOnly
                                    additional = file(TagCode.AlbumArtist) &
                                                 (If(yearOnly.Length = 0, "", ", " & yearOnly))
                                End If
                            End If
                        End If

                        ' Empty text is drawn as the unknown value in brackets.
                        surface.DrawText(g, If(mainResult.Length = 0, "[" & Localisation.UnknownValue & "]",
                                               mainResult), Fonts.Default, baseTextBounds, textAlignment,
                                         TextPaddingStyle.Standard, MusicBee.TextTrimStyle.EndEllipsis, 1)

                        ' The count line is skipped in text-only mode, because those rows are only
                        ' one line tall.
                        If Not Settings.DisableArtwork Then
                            TextRendering.DrawText(g, additional, Fonts.Small,
                                                   If(Not surface.ForeColor2.IsEmpty, surface.ForeColor2,
                                                      surface(0.45)),
                                                   secondaryTextBounds, textAlignment, TextPaddingStyle.Standard,
                                                   MusicBee.TextTrimStyle.EndEllipsis)
                        End If
                End Select
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' A worker that keeps taking queued artist requests and fetching their pictures until the
        ''' queue is empty. Each picture is rendered at thumbnail size, stored in the picture cache
        ''' and painted at once if its row is on screen.
        ''' </summary>
        Private Sub RetrieveArtistPictures()
            ' Taken at start and compared before painting. After a rebuild, row indexes refer to
            ' other values, so the picture is not painted straight onto the screen.
            Dim startVersion As Integer = buildPanelVersion

            While True
                Try
                    Dim rowIndex As Integer
                    Dim value As String
                    ' Requests are taken in arrival order. The worker lowers the thread count
                    ' inside this lock before leaving, matching the increment made under the same
                    ' lock.
                    SyncLock retrieveArtists
                        If retrieveArtists.Count = 0 Then
                            Interlocked.Decrement(retrieveArtistsThreadCount)
                            Exit While
                        Else
                            rowIndex = retrieveArtists(0).Key
                            value = retrieveArtists(0).Value
                            retrieveArtists.RemoveAt(0)
                        End If
                    End SyncLock

                    ' Fetches and saves a picture for the name with no source file. Without data
                    ' the row keeps its placeholder.
                    Dim pictureData As BufferedData = ArtistManager.ThumbCache.SavePicture(value, CType(Nothing, MediaFile))

                    If pictureData.HasValue Then
                        ' The thumbnail is rendered off-screen at the target size so it can be
                        ' both cached and painted.
                        Dim thumbBitmap As Win32.GdiBitmap = New Win32.GdiBitmap(targetPictureSize)
                        Try
                            thumbBitmap.SetImage(
                                Sub(g)
                                    g.Clear(RowColors.Default.BackColor)
                                    DrawScaledPicture(g, ImagingHelper.GetBitmap(pictureData),
                                                      New Rectangle(New Point(0, 0), targetPictureSize))
                                End Sub)
                            UpdateCachedPicture(rowIndex, thumbBitmap)
                            ' Painting uses the control's Graphics, so it is marshalled to the UI
                            ' thread.
                            MusicBeeApplication.Invoke(New MethodInvoker(
                                Sub()
                                    Dim artworkBounds As New Rectangle(PictureLocation(rowIndex), targetPictureSize)

                                    ' Paints only if the picture's bounds overlap the visible
                                    ' height and the list has not been rebuilt meanwhile.
                                    ' Otherwise the cached copy appears on the next paint.
                                    If artworkBounds.Bottom > 0 AndAlso
                                            artworkBounds.Top < DirectCast(Me, MusicBee.Controls.Panel).Height AndAlso
                                            startVersion = buildPanelVersion Then
                                        Using g As Graphics = CreateGraphics()
                                            thumbBitmap.Render(g, artworkBounds.Location)
                                        End Using
                                    End If
                                End Sub))
                        Finally
                            ' Disposed after use; UpdateCachedPicture and the UI call have already
                            ' run by this point.
                            thumbBitmap.Dispose()
                        End Try
                    End If
                Catch ex As Exception
                End Try
            End While
        End Sub

        ''' <summary>
        ''' Type-ahead search on comparable values. Characters typed within 1500 ms of each other
        ''' build one search string, and any longer pause starts a new one.
        ''' </summary>
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            Dim prevIndex As Integer = SelectedIndex
            If Not Char.IsControl(e.KeyChar) Then
                ' reset search on >1500ms delay
                If (DateTime.UtcNow.Ticks - lastKeyPressTime) \ TimeSpan.TicksPerMillisecond > 1500 Then
                    searchFor = e.KeyChar
                Else
                    searchFor &= e.KeyChar
                End If

                Dim selIndex As Integer = SelectedIndex
                Dim count As Integer = listItems.Length

                ' Typing the letter the current row already starts with moves to the next row only
                ' if that row starts with it too, so repeated presses step through one letter's
                ' entries.
                If selIndex > 0 AndAlso searchFor.Length = 1 AndAlso
                        GetComparableDisplayValue(selIndex).StartsWith(searchFor, StringComparison.OrdinalIgnoreCase) Then
                    ' go to next item starting with the same letter
                    If selIndex + 1 < count AndAlso
                            GetComparableDisplayValue(selIndex + 1).StartsWith(searchFor,
                                                                               StringComparison.OrdinalIgnoreCase) Then
                        prevIndex = selIndex + 1
                        SelectedIndex = selIndex + 1
                    End If
                Else
                    ' Otherwise the first row from 1 onward that starts with the string is found.
                    ' With first-character grouping that match is the header, so the row after it
                    ' is selected.
                    For i As Integer = 1 To count - 1
                        If GetComparableDisplayValue(i).StartsWith(searchFor, StringComparison.OrdinalIgnoreCase) Then
                            prevIndex = i
                            If Settings.GroupByFirstCharacter Then
                                i += 1
                            End If
                            SelectedIndex = i
                            Exit For
                        End If
                    Next
                End If
            End If
            ' Scrolls to the matched row; with first-character grouping that is the header, so it
            ' stays on screen.
            If prevIndex <> -1 Then
                EnsureVisible(prevIndex)
            End If
            e.Handled = True
            lastKeyPressTime = DateTime.UtcNow.Ticks
        End Sub

        ''' <summary>
        ''' Right-click opens a context menu unless the settings disable it. The menu is built once
        ''' and refreshed on each opening.
        ''' </summary>
        Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseClick(e)

            If e.Button = Windows.Forms.MouseButtons.Right AndAlso Not Settings.DisableContextMenu Then
                If contextMenu Is Nothing Then
                    contextMenu = New CustomContextMenuStrip()

                    contextMenu.SuspendLayout()

                    playNowMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.PlNo", "Play Now"),
                                                               ApplicationCommand.PlaybackPlayNow)
                    playShuffledMenuItem = New ToolStripCommandItem(
                        Localisation.GetTranslation("Main.menu.PlayShuf", "Play Shuffled"),
                        ApplicationCommand.PlaybackPlayAllInPanelShuffled)
                    playNextMenuItem = New ToolStripCommandItem(
                        Localisation.GetTranslation("Main.menu.QuNe", "Queue Next") & "      ",
                        ApplicationCommand.PlaybackPlayNext)
                    ' The text is set when the menu opens, because it depends on the shuffle
                    ' state.
                    playLastMenuItem = New ToolStripCommandItem("", ApplicationCommand.PlaybackPlayLast)
                    contextMenu.Items.AddRange(
                        New ToolStripItem() {playNowMenuItem, playShuffledMenuItem,
                                             playNextMenuItem, playLastMenuItem})

                    ' Without extra panel items, the send-to group is added when a subclass has
                    ' provided it. The play commands then act on the displayed files.
                    If parentPanel.ContextMenuItems Is Nothing Then
                        If sendToMenuItem IsNot Nothing Then
                            playNowMenuItem.AutoSelectFiles = FileAutoSelectMode.DisplayedFiles
                            playShuffledMenuItem.AutoSelectFiles = FileAutoSelectMode.DisplayedFiles
                            playNextMenuItem.AutoSelectFiles = FileAutoSelectMode.DisplayedFiles
                            playLastMenuItem.AutoSelectFiles = FileAutoSelectMode.DisplayedFiles
                            contextMenu.Items.AddRange(New ToolStripItem() {New ToolStripSeparator(),
                                                                            sendToMenuItem,
                                                                            addToPlaylistMenuItem,
                                                                            pasteArtworkMenuItem})
                        End If
                    Else
                        contextMenu.Items.Add(New ToolStripSeparator())
                        contextMenu.Items.AddRange(parentPanel.ContextMenuItems)
                    End If

                    contextMenu.ResumeLayout()
                End If

                ' Opening is cancelled by default when no row is selected. ContextMenuOpening
                ' handlers may change that either way.
                Dim cancelEventArgs As New CancelEventArgs()
                cancelEventArgs.Cancel = (SelectedIndex = -1)
                parentPanel.OnContextMenuOpening(contextMenu, cancelEventArgs)
                If Not cancelEventArgs.Cancel Then
                    playLastMenuItem.Text = If(PlayManager.ShuffleEnabled,
                                               Localisation.GetTranslation("Main.menu.QueRand", "Queue Random"),
                                               Localisation.GetTranslation("Main.menu.QuLa.2", "Queue Last"))
                    If pasteArtworkMenuItem IsNot Nothing Then
                        Try
                            pasteArtworkMenuItem.Visible = Not MusicBee.Settings.EnvironmentSettings.ApplicationLocked
                            ' Pasting artwork is enabled only for a value row: not the All row,
                            ' and not row 1 when it shows the empty-value text. The list must not
                            ' be showing albums, and the clipboard must hold an image.
                            pasteArtworkMenuItem.Enabled =
                                SelectedIndex > 0 AndAlso
                                (SelectedIndex > 1 OrElse
                                 String.Compare(Me(1)(0).Text, Localisation.EmptyValue,
                                                StringComparison.Ordinal) <> 0) AndAlso
                                effectiveDisplayField <> TagCode.Album AndAlso
                                Clipboard.ContainsImage()
                        Catch ex As Exception
                        End Try
                    End If
                    contextMenu.Show(Me, e.Location)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Double-click plays the displayed files at once, except in podcast mode.
        ''' </summary>
        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            If Settings.DisplayField <> TagCode.PodcastSubscription Then
                PlayManager.PlayFilesNow(MusicBeeApplication.GetFiles(FileSelectMode.DisplayedFiles), Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Shows the full value as a tooltip when the pointer is over the text area of a value row
        ''' and the text is wider than that area. The area uses the offset OnDrawSubItem draws with.
        ''' </summary>
        Protected Overrides Sub OnMouseHover(ByVal e As MouseEventArgs)
            Try
                Dim rowIndex As Integer = GetRowAtPoint(e.Location)

                If rowIndex > 0 Then
                    Dim textBounds As Rectangle = ItemBounds(rowIndex)
                    textBounds.X += targetPictureSize.Width + Display.DpiScaledPx(9)
                    textBounds.Width -= targetPictureSize.Width + Display.DpiScaledPx(9)

                    If textBounds.Contains(e.Location) Then
                        Dim tipText As String = GetDisplayValue(rowIndex)

                        If TextRendering.MeasureText(tipText, DirectCast(Me, Win32Control).Font).Width > textBounds.Width Then
                            ShowToolTip(tipText, Nothing)
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Copied from the panel by UpdateConfiguration; almost every method here reads it.
        ''' </summary>
        Public Settings As ThumbBrowserSettings

        Private ReadOnly parentPanel As ThumbBrowserPanel

        Private contextMenu As CustomContextMenuStrip

        Private allowAlternateRowColors As Boolean

        ''' <summary>
        ''' Starts from the current settings, so the first UpdateConfiguration does not see a crop
        ''' change.
        ''' </summary>
        Private lastCropToCircle As Boolean = MusicBee.Settings.GuiSettings.DrawCircularArtistPicture AndAlso
                                              MusicBee.Settings.PanelConfiguration.ThumbBrowser.AllowArtistPictures

        ''' <summary>
        ''' One entry per row in podcast and playlist modes. Otherwise the input to BuildPanel.
        ''' </summary>
        Private sourceFiles As MediaFile()
        ''' <summary>
        ''' Kept so Reload can rebuild with the same filter.
        ''' </summary>
        Private included As BitArray
        ''' <summary>
        ''' The single background thread for LoadFiles and Reload.
        ''' </summary>
        Private loaderThread As Thread
        Public RowColors As ColorSet
        ''' <summary>
        ''' Starts empty so the first row checks have an array to read. BuildPanel replaces it under
        ''' drawingLock.
        ''' </summary>
        Protected listItems As FilterListValue() = New FilterListValue() {}
        ''' <summary>
        ''' Maps album id text to the first file seen with that album. BuildPanel adds to it, and
        ''' only adds ids not already present.
        ''' </summary>
        Private albumFileLookup As New Dictionary(Of String, MediaFile)(StringComparer.Ordinal)
        ''' <summary>
        ''' The display field after sort-artist fields are mapped to Artist; this is the value that
        ''' mode checks use.
        ''' </summary>
        Protected effectiveDisplayField As TagCode
        Protected cropToCircle As Boolean
        Private activeFilterField As TagCode
        Private synchronousPictureRetrieve As Boolean
        ''' <summary>
        ''' Size.Empty in text-only mode, otherwise a square of SmallPictureSize.
        ''' </summary>
        Private targetPictureSize As Size
        Private showAlbumCount As Boolean
        ''' <summary>
        ''' Changed only with Interlocked and read under the retrieveArtists lock.
        ''' </summary>
        Private retrieveArtistsThreadCount As Integer = 0
        Private buildPanelVersion As Integer = 0

        ''' <summary>
        ''' Caps the number of concurrent artist-picture workers.
        ''' </summary>
        Private Const MaxArtistThreads As Integer = 2

        ''' <summary>
        ''' The type-ahead string and the tick count of the last key press.
        ''' </summary>
        Private searchFor As String
        Private lastKeyPressTime As Long

        Protected playNowMenuItem As ToolStripCommandItem,
                  playShuffledMenuItem As ToolStripCommandItem,
                  playNextMenuItem As ToolStripCommandItem,
                  playLastMenuItem As ToolStripCommandItem

        Protected sendToMenuItem As SendToMenuItem, addToPlaylistMenuItem As SendToPlaylistMenuItem
        Protected pasteArtworkMenuItem As CustomToolStripMenuItem

        ''' <summary>
        ''' Queue of (row index, artist name) requests for the workers. It doubles as their lock
        ''' object.
        ''' </summary>
        Private ReadOnly retrieveArtists As New List(Of KeyValuePair(Of Integer, String))()

        ''' <summary>
        ''' Shared by BuildPanel and OnPaint.
        ''' </summary>
        Private ReadOnly buildLock As New Object()

        ''' <summary>
        ''' Two slots of placeholder bitmaps, chosen by imagesIndex. They are locked while being
        ''' drawn.
        ''' </summary>
        Private ReadOnly cachedGenreImage(1) As Bitmap,
                         cachedArtistImage(1) As Bitmap

        ''' <summary>
        ''' The built time, dirty time and the field pair the grouping map was last built for.
        ''' TagCode.None forces a rebuild.
        ''' </summary>
        Private cachedPictureGroupingBuiltTimestamp As Long,
                cachedPictureGroupingDirtyTimestamp As Long,
                cachedPictureGroupingDisplayTagCode As TagCode = TagCode.None,
                cachedPictureGroupingGroupByTagCode As TagCode = TagCode.None
        Private cachedPictureGroupingFiles As Dictionary(Of String, MediaFile)
        Private ReadOnly cachedPictureGroupingLock As New Object()

        ''' <summary>
        ''' Shared by all grids: the genre icon files found in the application folder.
        ''' </summary>
        Private Shared cachedGenrePictureUrls As HashSet(Of Url)
    End Class
End Class
