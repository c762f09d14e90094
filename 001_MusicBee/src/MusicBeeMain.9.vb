' Supplies two parts of the artwork panel's picture grid: the right-click menu for albums and
' artists, and the renderer that draws caption text and star ratings under each picture. It also
' holds the teardown for the grid's picture cache manager. The menu builds its item list once in
' its constructor, then on every opening reshows and reconfigures those items from the parent
' panel's selection, grouping, locked state and clipboard. The renderer must be set up by
' Initialise before any DrawTemplate call. Initialise fixes row heights, wrap flags and the
' drawing size, and DrawTemplate uses them to lay rows out top to bottom, carrying text that
' overflows one row into the next through DrawCombinedText. The cache manager's Dispose stops its
' timer, aborts its worker threads and only then disposes its wait handle.
Imports MusicBee.Media

Partial Friend NotInheritable Class MusicBeeMain
    Inherits Controls.Form
    Implements MusicBeeParentWindow
    Implements IHeaderPanel
    Implements IMessageFilter

    Partial Private Class MediaArtworkPanel
        Inherits Win32Control
        Implements IMainMediaFilePanel
        Implements IMediaFileGrid
        Implements ISelectablePanel
        Implements IMessageFilter

        Partial Private Class PicturesDisplayPanel
            Inherits Controls.Panel
            Implements ISelectablePanel


            ''' <summary>
            ''' Context menu for the picture grid. The item set is fixed at construction, and
            ''' OnOpening only toggles visibility, text and commands on those items before each
            ''' display.
            ''' </summary>
            Private Class AlbumMediaContextMenu
                Inherits Controls.CustomContextMenuStrip

                ''' <summary>
                ''' Not ReadOnly because Dispose clears it; the click and search handlers
                ''' dereference it and assume the menu is not used after disposal.
                ''' </summary>
                Private parent As PicturesDisplayPanel
                ''' <summary>
                ''' Passed to the play submenu and used in OnOpening to choose between "Delete" and
                ''' "Remove" wording.
                ''' </summary>
                Private ReadOnly parentContentType As ContentType
                Private ReadOnly playMenuItem As PlayContextMenu
                Private ReadOnly searchMenuItem As SearchMenuItem
                Private ReadOnly editMenuItem As New ToolStripCommandItem("", ApplicationCommand.EditProperties)
                ''' <summary>
                ''' Created with no command; OnOpening assigns the album-picture or artist-picture
                ''' paste command on each opening.
                ''' </summary>
                Private ReadOnly pasteArtworkMenuItem As New ToolStripCommandItem("", ApplicationCommand.None)
                ''' <summary>
                ''' Both rating items share the same class but target different tags, one for the
                ''' single track and one for the album rating.
                ''' </summary>
                Private ReadOnly ratingTrackMenuItem As New RatingMenuItem(True, TagCode.Rating)
                Private ReadOnly ratingAlbumMenuItem As New RatingMenuItem(True, TagCode.RatingAlbum)
                ''' <summary>
                ''' These two items are given the content location's device id on every opening, so
                ''' the targets they offer follow the panel's current location.
                ''' </summary>
                Private ReadOnly sendToMenuItem As New SendToMenuItem(FileAutoSelectMode.None, False)
                Private ReadOnly addToPlaylistMenuItem As New SendToPlaylistMenuItem(FileAutoSelectMode.None)
                ''' <summary>
                ''' The handler is bound at field initialisation, so the click always acts on the
                ''' parent panel's selection at the moment of the click.
                ''' </summary>
                Private ReadOnly removeMenuItem As New Controls.CustomToolStripMenuItem("", New EventHandler(AddressOf removeMenuItem_Click))
                Private ReadOnly autoTagByAlbumSeparator As New ToolStripSeparator
                Private ReadOnly autoTagByAlbumMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.AubyAl", "Auto-Tag by Album"), ApplicationCommand.ToolsAutoTagAlbum)
                Private ReadOnly autoTagByTrackMenuItem As New AutoTagByTrackMenuItem
                Private ReadOnly searchInternetMenuItem As Controls.SearchInternetMenuItem
                Private ReadOnly searchSeparator As New ToolStripSeparator
                Private ReadOnly configureAlbumSortSeparator As New ToolStripSeparator
                ''' <summary>
                ''' Parent of the three sort choices; it has no handler of its own and is only shown
                ''' when an artist panel is open in the expanded area.
                ''' </summary>
                Private ReadOnly configureAlbumSortMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SoAlbby", "Sort Albums"))
                ''' <summary>
                ''' All three sort items share one handler, which tells them apart by comparing
                ''' sender with each field.
                ''' </summary>
                Private ReadOnly configureAlbumSortTitleMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SoAlbTitle", "by Title"), New EventHandler(AddressOf configureAlbumSortMenuItem_Click))
                Private ReadOnly configureAlbumSortYearDescMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SoAlbYearD", "by Year (desc)"), New EventHandler(AddressOf configureAlbumSortMenuItem_Click))
                Private ReadOnly configureAlbumSortYearAscMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.SoAlbYearA", "by Year (asc)"), New EventHandler(AddressOf configureAlbumSortMenuItem_Click))
                Private ReadOnly pluginsMenuSeparator As New ToolStripSeparator
                ''' <summary>
                ''' Plugin items fetched at construction; kept so the constructor knows whether to
                ''' add the plugins separator.
                ''' </summary>
                Private ReadOnly mainPluginMenuItems As ToolStripItem()

                ''' <summary>
                ''' Items whose constructors need the parent panel are created here rather than at
                ''' field level, because the parent is not available until now.
                ''' </summary>
                Public Sub New(ByVal parent As PicturesDisplayPanel, ByVal parentContentType As ContentType)
                    Me.parent = parent
                    Me.parentContentType = parentContentType
                    Me.playMenuItem = New PlayContextMenu(parent.parent, parentContentType)
                    Me.searchMenuItem = New SearchMenuItem(parent.parent)
                    ' The search item gets callbacks to start the multi-album artwork search and
                    ' to set and restore the wait cursor around a picture search.
                    Me.searchInternetMenuItem = New Controls.SearchInternetMenuItem(False, AddressOf OnMultiAlbumArtworkSearch, AddressOf OnPictureSearchBegin, AddressOf OnPictureSearchEnd, Nothing)
                    ' Layout is suspended while the whole item list is added so the strip lays out
                    ' once, at ResumeLayout.
                    SuspendLayout()
                    ' Play items come first, then a separator and the fixed edit, rating, send-to,
                    ' tagging, search and sort items in display order.
                    Items.AddRange(Me.playMenuItem.GetMenuItems)
                    Items.AddRange(New ToolStripItem() {New ToolStripSeparator, editMenuItem, pasteArtworkMenuItem, ratingTrackMenuItem, ratingAlbumMenuItem,
                                                        addToPlaylistMenuItem, sendToMenuItem, removeMenuItem, autoTagByAlbumSeparator, autoTagByAlbumMenuItem, autoTagByTrackMenuItem, searchInternetMenuItem, searchSeparator, searchMenuItem, configureAlbumSortSeparator, configureAlbumSortMenuItem})
                    ' The track rating item's caption is replaced after creation so it reads as a
                    ' track rating rather than the default rating text.
                    Me.ratingTrackMenuItem.Text = Localisation.GetTranslation("Main.menu.RaByTrack", "Rating Track")
                    Me.configureAlbumSortMenuItem.DropDownItems.AddRange(New ToolStripItem() {configureAlbumSortTitleMenuItem, configureAlbumSortYearDescMenuItem, configureAlbumSortYearAscMenuItem})
                    ' Only the displayed shortcut text is set; the Delete key itself is handled
                    ' elsewhere.
                    Me.removeMenuItem.ShortcutKeyDisplayString = "Del"
                    ' Plugin items are appended only when there are any, so a menu with no plugin
                    ' items ends without a trailing separator. Dispose checks for the separator to
                    ' know whether this step ran.
                    mainPluginMenuItems = PluginManager.GetContextMenuItems("Main")
                    If mainPluginMenuItems.Length > 0 Then
                        Me.Items.Add(pluginsMenuSeparator)
                        Me.Items.AddRange(mainPluginMenuItems)
                    End If
                    ResumeLayout()
                End Sub

                ''' <summary>
                ''' Clears the parent link first so handlers can no longer reach the panel, then
                ''' detaches plugin items before the base disposal.
                ''' </summary>
                Protected Overrides Sub Dispose(ByVal disposing As Boolean)
                    parent = Nothing
                    ' The separator is present only when the constructor added plugin items, so
                    ' this test tells whether any need removing.
                    If Me.Items.Contains(pluginsMenuSeparator) Then
                        ' A ToolStrip disposes the items it still holds, so the items the plugin
                        ' manager hands out are taken off the strip first. The list is fetched
                        ' again rather than using the stored array.
                        Dim menuItems As ToolStripItem() = PluginManager.GetContextMenuItems("Main")
                        SuspendLayout()
                        ' Removal runs from the last item to the first.
                        For i As Integer = menuItems.Length - 1 To 0 Step -1
                            Me.Items.Remove(menuItems(i))
                        Next
                        Me.Items.Remove(pluginsMenuSeparator)
                        ResumeLayout()
                    End If
                    ' The separator and play submenu are disposed explicitly; the separator is no
                    ' longer on the strip whenever it was removed above.
                    pluginsMenuSeparator.Dispose()
                    playMenuItem.Dispose()
                    MyBase.Dispose(disposing)
                End Sub

                ''' <summary>
                ''' Reconfigures every item for the current selection just before the menu shows.
                ''' All items are first made visible again, because earlier openings may have hidden
                ''' some, and each later step then hides or relabels what does not apply.
                ''' </summary>
                Protected Overrides Sub OnOpening(ByVal e As System.ComponentModel.CancelEventArgs)
                    Dim selectedFiles As List(Of MediaFile) = parent.SelectedFiles
                    Dim selectedFile As MediaFile
                    Dim selectedArtist As String
                    ' With album grouping the search submenu sorts by artist; otherwise it uses
                    ' the tag the panel currently groups by.
                    Dim sortByTagCode As TagCode = If(parent.pictureGroupBy = PictureFileGrouping.Album, TagCode.Artist, parent.GetGroupByTagCode(True))
                    ' An empty selection still gets a blank MediaFile and an empty artist, so the
                    ' tag lookups further down, such as the album name for the internet search,
                    ' have a file to read.
                    If selectedFiles.Count = 0 Then
                        selectedArtist = ""
                        selectedFile = New MediaFile
                    Else
                        selectedFile = selectedFiles(0)
                        ' The panel's selected artist wins; only when it is Nothing does the first
                        ' selected file's Artist tag stand in.
                        selectedArtist = parent.SelectedArtist
                        If selectedArtist Is Nothing Then
                            selectedArtist = selectedFile(TagCode.Artist)
                        End If
                    End If
                    SuspendLayout()
                    For i As Integer = 0 To Items.Count - 1
                        Items(i).Visible = True
                    Next
                    ' Menu keys are assigned after everything is visible again, so each opening
                    ' starts from the full item list.
                    KeyboardHandler.SetMenuKeys(Items)
                    ' The play submenu is set up with the same selection and artist before the
                    ' lock check, which relies on its item references.
                    playMenuItem.Initialise(selectedFiles, selectedArtist, Nothing)
                    ' In locked mode every top-level item is hidden except remove-from-queue and
                    ' skip-track, and the four play items are then shown again. Steps below may
                    ' set some items visible again.
                    If MusicBee.Settings.EnvironmentSettings.ApplicationLocked Then
                        For Each item As ToolStripItem In Items
                            If item IsNot playMenuItem.RemoveFromQueueMenuItem AndAlso item IsNot playMenuItem.SkipTrackMenuItem Then
                                item.Visible = False
                            End If
                        Next
                        playMenuItem.PlayMenuItem.Visible = True
                        playMenuItem.PlayNextMenuItem.Visible = True
                        playMenuItem.PlayLastMenuItem.Visible = True
                        playMenuItem.PlayMoreMenuItem.Visible = True
                    End If
                    ' In locked mode the edit command is offered as view-only.
                    editMenuItem.Text = If(MusicBee.Settings.EnvironmentSettings.ApplicationLocked, Localisation.GetTranslation("Main.menu.ViPr", "View Properties"), Localisation.GetTranslation("Main.menu.Edit.2", "Edit"))
                    ' Any shortcut text left over from an earlier opening is cleared.
                    pasteArtworkMenuItem.ShortcutKeyDisplayString = ""
                    ' True when the click landed in the expanded album area and either no artist
                    ' panel is shown, or one is shown and a specific album in it was clicked
                    ' (index not -1).
                    Dim isSelectedAlbumClicked As Boolean = parent.clickedExpandedAlbumArea AndAlso
                                                    (Not parent.expandedPanel.ArtistPanelShown OrElse
                                                        parent.expandedPanel.ArtistPanelShown AndAlso Not parent.expandedPanel.ArtistPanelClickedAlbumIndex = -1)
                    ' Album grouping, or a click on a particular album, pastes album artwork; any
                    ' other click pastes an artist picture.
                    If parent.pictureGroupBy = PictureFileGrouping.Album OrElse isSelectedAlbumClicked Then
                        pasteArtworkMenuItem.Text = Localisation.GetTranslation("Main.menu.PasteArt", "Paste Artwork")
                        pasteArtworkMenuItem.SetCommand(ApplicationCommand.EditPasteAlbumPicture)
                    Else
                        pasteArtworkMenuItem.Text = Localisation.GetTranslation("Main.menu.PasteArtPic", "Paste Artist Picture")
                        pasteArtworkMenuItem.SetCommand(ApplicationCommand.EditPasteArtistPicture)
                    End If
                    ' Paste is offered only when the clipboard holds an image and the application
                    ' is not locked.
                    pasteArtworkMenuItem.Visible = ClipboardManager.ContainsImage AndAlso Not MusicBee.Settings.EnvironmentSettings.ApplicationLocked

                    ' Album context: either the grid groups by album, or the click hit a specific
                    ' album inside an artist panel in the expanded area.
                    Dim isAlbumRatingShown As Boolean = parent.pictureGroupBy = PictureFileGrouping.Album OrElse (parent.clickedExpandedAlbumArea AndAlso parent.expandedPanel.ArtistPanelShown AndAlso Not parent.expandedPanel.ArtistPanelClickedAlbumIndex = -1)
                    ' Starts as "album rating can be set by hand"; the branches below narrow or
                    ' clear it before it decides the album rating menu at the end.
                    Dim isAutoCalcAlbumRatingsDisabled As Boolean = Not MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings
                    ' Track branch: the click was in the expanded album area, something is
                    ' selected there and there are no right-clicked files. Only here is per-track
                    ' rating and auto-tag by track offered.
                    If parent.clickedExpandedAlbumArea AndAlso parent.SelectedIndices.Count > 0 AndAlso parent.rightClickedFiles Is Nothing Then
                        ' The track rating item appears only for exactly one selected track in the
                        ' expanded panel.
                        Dim showTrackRatingMenuItem As Boolean = parent.expandedPanel.SelectedIndices.Count = 1 AndAlso parent.rightClickedFiles Is Nothing
                        ratingTrackMenuItem.Visible = showTrackRatingMenuItem
                        If showTrackRatingMenuItem Then ratingTrackMenuItem.SetMenu(selectedFiles)
                        ' Cleared so the album rating menu is not set up below while track items
                        ' are being shown.
                        isAutoCalcAlbumRatingsDisabled = False
                        ratingAlbumMenuItem.Visible = False
                        autoTagByTrackMenuItem.Visible = Not MusicBee.Settings.EnvironmentSettings.ApplicationLocked
                        searchInternetMenuItem.Visible = False
                    Else
                        ' Album rating can be set by hand only when auto-calculated album ratings
                        ' are off and the click is in album context.
                        isAutoCalcAlbumRatingsDisabled = isAutoCalcAlbumRatingsDisabled AndAlso isAlbumRatingShown
                        autoTagByTrackMenuItem.Visible = False
                        ratingTrackMenuItem.Visible = False
                        ratingAlbumMenuItem.Visible = isAutoCalcAlbumRatingsDisabled
                        searchInternetMenuItem.Visible = isAlbumRatingShown AndAlso Not MusicBee.Settings.EnvironmentSettings.ApplicationLocked
                        ' The internet search is primed from the first selected file, or from the
                        ' blank file when nothing is selected, so its album, album-artist and
                        ' title fields read empty.
                        searchInternetMenuItem.SourceFiles = selectedFiles
                        searchInternetMenuItem.AlbumName = selectedFile(TagCode.Album)
                        searchInternetMenuItem.ArtistName = selectedFile(TagCode.AlbumArtist)
                        searchInternetMenuItem.TrackTitle = selectedFile(TagCode.Title)
                    End If
                    ' Auto-tag by album stays visible but is greyed out outside album context.
                    autoTagByAlbumMenuItem.Enabled = isAlbumRatingShown
                    ' The album rating submenu is filled from the selection only when it is
                    ' visible.
                    If isAutoCalcAlbumRatingsDisabled Then ratingAlbumMenuItem.SetMenu(selectedFiles)
                    sendToMenuItem.SetPortableDeviceId(parent.Settings.ContentLocation.DeviceId)
                    sendToMenuItem.SetSendToItems(selectedFiles)
                    addToPlaylistMenuItem.SetPortableDeviceId(parent.Settings.ContentLocation.DeviceId)
                    ' The caption depends on whether deletion must always prompt for this content
                    ' type.
                    Me.removeMenuItem.Text = If(FileHelper.IsDeletePromptMandatory(parentContentType), Localisation.GetTranslation("Main.menu.Delete", "Delete"), Localisation.GetTranslation("Main.menu.Remove", "Remove"))
                    ' The search submenu gets the selection, the sort tag chosen above and the
                    ' resolved artist.
                    searchMenuItem.Initialise(selectedFiles, sortByTagCode, selectedArtist, Nothing)
                    ' Album sort options only apply when the click was in the expanded area with
                    ' an artist panel open; elsewhere both the item and its separator are hidden.
                    If Not parent.clickedExpandedAlbumArea Then
                        configureAlbumSortMenuItem.Visible = False
                        configureAlbumSortSeparator.Visible = False
                    Else
                        configureAlbumSortSeparator.Visible = parent.expandedPanel.ArtistPanelShown
                        configureAlbumSortMenuItem.Visible = parent.expandedPanel.ArtistPanelShown
                        ' Exactly one of the three sort items is checked, the one matching the
                        ' stored artist album sort setting.
                        configureAlbumSortYearAscMenuItem.CheckState = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistAlbumSort <> ArtistAlbumSort.YearAsc, CheckState.Unchecked, CheckState.Checked)
                        configureAlbumSortYearDescMenuItem.CheckState = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistAlbumSort <> ArtistAlbumSort.YearDesc, CheckState.Unchecked, CheckState.Checked)
                        configureAlbumSortTitleMenuItem.CheckState = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistAlbumSort <> ArtistAlbumSort.Title, CheckState.Unchecked, CheckState.Checked)
                    End If
                    ResumeLayout()
                End Sub

                ''' <summary>
                ''' Removes the files selected at click time from the panel's content location; the
                ''' final False is passed straight through to RemoveSelectedFiles.
                ''' </summary>
                Private Sub removeMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                    RemoveSelectedFiles(parent.Settings.ContentLocation, parent.SelectedFiles, False)
                End Sub

                ''' <summary>
                ''' Called by the internet search item when several albums are involved; it runs the
                ''' missing-pictures auto-tag command with no arguments.
                ''' </summary>
                Private Sub OnMultiAlbumArtworkSearch()
                    MusicBeeApplication.Commands.Invoke(ApplicationCommand.ToolsAutoTagMissingPictures, Nothing, Nothing)
                End Sub

                ''' <summary>
                ''' The wait cursor set here is restored by OnPictureSearchEnd when the search
                ''' completes.
                ''' </summary>
                Private Sub OnPictureSearchBegin(ByVal sender As Object, ByVal e As Controls.PictureSearchBeginEventArgs)
                    parent.Cursor = Cursors.WaitCursor
                End Sub

                Private Sub OnPictureSearchEnd(ByVal sender As Object, ByVal e As Controls.PictureSearchCompleteEventArgs)
                    parent.Cursor = Cursors.Default
                End Sub

                ''' <summary>
                ''' Stores the chosen sort in the shared panel settings, then rebuilds the expanded
                ''' panel so its albums are reordered at once.
                ''' </summary>
                Private Sub configureAlbumSortMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
                    If sender Is configureAlbumSortYearAscMenuItem Then
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistAlbumSort = ArtistAlbumSort.YearAsc
                    ElseIf sender Is configureAlbumSortYearDescMenuItem Then
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistAlbumSort = ArtistAlbumSort.YearDesc
                    Else
                        MusicBee.Settings.PanelConfiguration.ArtworkPanel.ArtistAlbumSort = ArtistAlbumSort.Title
                    End If
                    ' Reset comes before the reload so LoadSelectedFiles starts from an empty
                    ' panel; the area is then resized to the size the reload returns.
                    parent.expandedPanel.Reset()
                    parent.SetExpandedPanelArea(parent.expandedPanel.LoadSelectedFiles(True, False, False), False)
                End Sub
            End Class

            ''' <summary>
            ''' Draws the caption block for one picture or one group header. Per-line state is fixed
            ''' by Initialise and read by every draw, while the fields used during drawing are
            ''' guarded by resourceLock.
            ''' </summary>
            Private Class TemplateRenderer

                ' set at initialisation only
                Private templateLines As NamingConvention()
                ''' <summary>
                ''' Line fonts, indexed like templateLines; the merge step in Initialise may copy
                ''' entries between slots.
                ''' </summary>
                Private font() As Font
                ''' <summary>
                ''' Row height per template line in pixels; rows advance by this amount even when a
                ''' line's text is carried into the next row.
                ''' </summary>
                Private fontHeightValue() As Integer
                ''' <summary>
                ''' Per-line contrast as a percentage, divided by 100 before it reaches
                ''' ContrastColor.
                ''' </summary>
                Private textContrast() As Integer
                ''' <summary>
                ''' When set for a line, the line is drawn in full on its own row even if it is too
                ''' wide, and nothing from it is carried into the next row.
                ''' </summary>
                Private forceEndWrap() As Boolean
                Private textOverflowTrimStyle As TextTrimStyle
                ''' <summary>
                ''' When set, text is drawn inside an inset of the picture width and the drawing
                ''' area gains extra height; otherwise the area gains extra width.
                ''' </summary>
                Private drawTextToPictureSize As Boolean
                Private textMergeAllowed As Boolean
                Private drawingArea As Size
                ''' <summary>
                ''' Longest word, in characters, that may be moved whole to the next row when text
                ''' wraps; longer words are split at the measured fit instead.
                ''' </summary>
                Private wordBreakCharCount As Integer

                ' variables set before rendering
                Private itemCountFont As Font = Nothing
                ''' <summary>
                ''' Vertical shift that lines the small item-count font up with the first line's
                ''' font.
                ''' </summary>
                Private itemCountYAdj As Integer

                ' working variables
                Private ReadOnly resourceLock As Object = New Object
                ''' <summary>
                ''' One star-rating helper reused for every draw; its location is moved before each
                ''' rating row is painted.
                ''' </summary>
                Private ReadOnly ratingsHandler As New StarRating


                Public Sub New()
                    ' nothing
                End Sub

                ''' <summary>
                ''' Copies the caller's arrays so the slot shuffle below never reorders the caller's
                ''' data, then derives row heights, wrap flags and the drawing size. The slot
                ''' shuffle writes to slot 2, so templateLines needs at least three slots when
                ''' merging applies to a single valid line.
                ''' </summary>
                Public Sub Initialise(ByVal templateLines() As NamingConvention, ByVal lineFonts() As Font, ByVal textContrast() As Integer,
                                      ByVal width As Integer, ByVal enableTextMerging As Boolean, textOverflowTrimStyle As TextTrimStyle, drawTextToPictureSize As Boolean)
                    Me.drawTextToPictureSize = drawTextToPictureSize
                    Me.templateLines = New NamingConvention(templateLines.Length - 1) {}
                    Array.Copy(templateLines, Me.templateLines, templateLines.Length)
                    ReDim font(lineFonts.Length - 1)
                    Array.Copy(lineFonts, font, lineFonts.Length)
                    ReDim fontHeightValue(templateLines.Length - 1)
                    Me.textContrast = New Integer(templateLines.Length - 1) {}
                    ' The contrast array is sized by the template lines, so textContrast must not
                    ' be longer than templateLines or the copy fails.
                    Array.Copy(textContrast, Me.textContrast, textContrast.Length)
                    ' The height arrays are sized by templateLines, while fonts keep the length of
                    ' lineFonts; every non-rating line index needs a font.
                    ReDim forceEndWrap(templateLines.Length - 1)

                    ' Running total of row heights, and the count of lines that produce text;
                    ' rating rows add height but are not counted as valid.
                    Dim height As Integer = 0
                    Dim validLineCount As Integer = 0
                    Dim hasStarRatingLine As Boolean = False
                    For i As Integer = 0 To templateLines.Length - 1
                        forceEndWrap(i) = False
                        Dim line As NamingConvention = templateLines(i)
                        If line Is Nothing Then Continue For
                        ' A line made of a single rating field becomes a star row, and the line
                        ' before it is forced to end on its own row so no text is carried into the
                        ' stars.
                        If line.Rules.Length = 1 AndAlso Fields.GetDataType(line.Rules(0).Field) = DataType.Rating Then
                            If i > 0 Then forceEndWrap(i - 1) = True
                            ' Star colours are set once, from the contrast of the first rating
                            ' line. A contrast of 0 makes the mix factor 1 rather than 0.
                            If Not hasStarRatingLine Then
                                hasStarRatingLine = True
                                StarRatingColors.ForeColor = StarRatingColors.ContrastColor(textContrast(i) / 100)
                                StarRatingColors.ForeColor2 = ColorElement.GetMidColor(StarRatingColors.ForeColor2, StarRatingColors.BackColor, If(textContrast(i) = 0, 1, textContrast(i) / 100))
                            End If
                            ' A star row is the fixed star height plus 6 scaled pixels, for both
                            ' its own row height and the total.
                            fontHeightValue(i) = (StarRating.FixedSize.Height + Display.DpiScaledPx(6))
                            height += (StarRating.FixedSize.Height + Display.DpiScaledPx(6))
                        ElseIf i = 1 AndAlso line.Rules.Length = 1 AndAlso line.Rules(0).Field = TagCode.None Then
                            validLineCount += 1
                            forceEndWrap(i) = True
                            Me.fontHeightValue(i) = Display.SmallFontHeight
                            height += If(enableTextMerging, fontHeightValue(0), Display.SmallFontHeight)
                            ' Baseline delta between the first line's font and the small font,
                            ' applied later when the count is drawn beside carried text.
                            itemCountYAdj = Display.GetFontBaseDelta(font(0), Fonts.Small)
                        Else
                            validLineCount += 1
                            ' From slot 2 on, each text line forces the line before it to end its
                            ' row, so only the first line can carry into the second.
                            If i > 1 Then forceEndWrap(i - 1) = True
                            fontHeightValue(i) = Display.GetFontHeight(font(i))
                            height += fontHeightValue(i)
                        End If
                    Next

                    If enableTextMerging AndAlso validLineCount = 1 Then
                        height += fontHeightValue(0)
                        forceEndWrap(0) = False
                        If Me.templateLines(1) IsNot Nothing Then
                            Me.templateLines(2) = Me.templateLines(1)
                            Me.font(2) = Me.font(1)
                            Me.fontHeightValue(2) = Me.fontHeightValue(1)
                            Me.forceEndWrap(2) = Me.forceEndWrap(1)
                        End If
                        Me.templateLines(1) = New NamingConvention
                        Me.font(1) = Me.font(0)
                        Me.fontHeightValue(1) = fontHeightValue(0)
                        Me.forceEndWrap(1) = True
                    End If

                    Me.textOverflowTrimStyle = textOverflowTrimStyle
                    ' No lines with height give an empty area. Otherwise 6 scaled pixels go to the
                    ' height when text is fitted to the picture width, or to the width when it is
                    ' not.
                    If height = 0 Then
                        drawingArea = New Size(0, 0)
                    ElseIf drawTextToPictureSize Then
                        drawingArea = New Size(width, height + Display.DpiScaledPx(6))
                    Else
                        drawingArea = New Size(width + Display.DpiScaledPx(6), height)
                    End If
                    textMergeAllowed = enableTextMerging
                    If textMergeAllowed Then
                        ' A single merged line may move a word of any length. Otherwise the limit
                        ' grows with width: the band factor is 2, 4 or 6 per hundred pixels,
                        ' doubled. For example, a width of 150 under the 110 band gives
                        ' 150*2\100=3, times 2 = 6; under the 175 band gives 150*4\100=6, times 2
                        ' = 12.
                        If validLineCount = 1 Then
                            wordBreakCharCount = Integer.MaxValue
                        Else
                            wordBreakCharCount = If(drawingArea.Width < Display.DpiScaledPx(110), drawingArea.Width * 2 \ 100, If(drawingArea.Width < Display.GetDpiScaledWidth(175), drawingArea.Width * 4 \ 100, drawingArea.Width * 6 \ 100)) * 2
                        End If
                    End If
                    ' The star hit area is the fixed star size plus 3 scaled pixels of height;
                    ' only its location changes per draw.
                    ratingsHandler.Bounds = New Rectangle(0, 0, StarRating.FixedSize.Width, StarRating.FixedSize.Height + Display.DpiScaledPx(3))
                End Sub

                Public Sub Dispose()
                    ' nothing to dispose
                End Sub

                ''' <summary>
                ''' Size of the block one template occupies, as fixed by the last Initialise call.
                ''' </summary>
                Public ReadOnly Property DrawingSize As Size
                    Get
                        Return Me.drawingArea
                    End Get
                End Property

                ''' <summary>
                ''' Row height of a template slot, exposed as the default indexed property.
                ''' </summary>
                Default Public ReadOnly Property FontHeight(ByVal index As Integer) As Integer
                    Get
                        Return fontHeightValue(index)
                    End Get
                End Property

                ''' <summary>
                ''' Draws one file's caption at pt, filling the whole drawing area with the back
                ''' colour first. Rows advance by each line's height, and in merge mode text that
                ''' does not fit is carried into the next row.
                ''' </summary>
                Public Sub DrawTemplate(ByVal g As Graphics, ByVal pt As Point, ByVal file As MediaFile, ByVal outlineOnly As Boolean)
                    ' Draws the caption rows top to bottom. Text that does not fit is carried in
                    ' carriedText, carriedFont, carriedContrast and carriedWidth into the next
                    ' row.
                    SyncLock resourceLock ' needed to protect mutable variables when drawing asynchronously
                        Dim carriedContrast, carriedWidth As Integer
                        Dim pictureDrawBounds As Rectangle
                        ' When fitted to the picture, text is inset by 2 scaled pixels
                        ' horizontally and 3 vertically, and shrunk by 4 in each direction.
                        If Me.drawTextToPictureSize Then
                            pictureDrawBounds = New Rectangle(pt.X + Display.DpiScaledPx(2), pt.Y + Display.DpiScaledPx(3), Me.drawingArea.Width - Display.DpiScaledPx(4), Me.drawingArea.Height - Display.DpiScaledPx(4))
                        Else
                            pictureDrawBounds = New Rectangle(pt, Me.drawingArea)
                        End If
                        Using brush As New SolidBrush(TextColors.BackColor)
                            g.FillRectangle(brush, New Rectangle(pt, Me.drawingArea))
                        End Using
                        Dim carriedText As String = Nothing
                        Dim carriedFont As Font = Nothing
                        For i As Integer = 0 To Me.templateLines.Length - 1
                            Dim nc As NamingConvention = Me.templateLines(i)
                            If nc Is Nothing Then Continue For
                            ' Rating rows are drawn as stars from the numeric tag. An unparsable
                            ' value becomes -1, so a negative star value is drawn.
                            If nc.Rules.Length = 1 AndAlso Fields.GetDataType(nc.Rules(0).Field) = DataType.Rating Then
                                Dim rating As Double
                                If Not Double.TryParse(file(nc.Rules(0).Field), rating) Then
                                    rating = -1
                                Else
                                    ' With auto-calculated ratings and half ratings disabled, a
                                    ' value on the 0 to 100 scale is rounded to whole stars: 50/20
                                    ' = 2.5, rounded away from zero to 3, gives 60.
                                    If MusicBee.Settings.TaggingSettings.MetaData.AutoCalcAlbumRatings Then
                                        If rating > 0 AndAlso MusicBee.Settings.TaggingSettings.MetaData.DisableHalfRatings Then
                                            rating = Math.Round(rating / 20, MidpointRounding.AwayFromZero) * 20
                                        End If
                                    ElseIf rating > 0 AndAlso rating <= 5 Then
                                        ' Without auto-calculation a value from 0 to 5 is read as
                                        ' a star count and scaled to 100: 3.5 becomes 70, drawn
                                        ' below as 70/20 = 3.5 stars.
                                        rating *= 20
                                    End If
                                End If
                                ' Stars are placed at the left edge for left-aligned text and
                                ' centred in the row otherwise.
                                ratingsHandler.Location = New Point(pictureDrawBounds.X + If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign = ContentAlignment.MiddleLeft, 0, (pictureDrawBounds.Width - StarRating.FixedSize.Width) \ 2), pictureDrawBounds.Y)
                                ratingsHandler.Colors = StarRatingColors
                                ratingsHandler.DrawStars(g, rating / 20, -1, True)
                                pictureDrawBounds.Y += Me.fontHeightValue(i)
                            Else
                                Dim lineText As String = nc.GetFormatedValue(file, False)
                                ' A line with no text and nothing carried is skipped without
                                ' advancing the row, so the rows below move up.
                                If String.IsNullOrEmpty(lineText) AndAlso String.IsNullOrEmpty(carriedText) Then Continue For
                                Dim lineTextFont As Font = Me.font(i)
                                ' The item-count line draws its rule's literal text in the
                                ' item-count font. It is dimmed with contrast -1 when a lowlight
                                ' colour is set, else contrast 45, and is fitted beside any
                                ' carried group name.
                                If i = 1 AndAlso nc.Rules.Length = 1 AndAlso nc.Rules(0).Field = TagCode.None Then
                                    Select Case MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign
                                    End Select
                                    lineText = nc.Rules(0).Text
                                    DrawCombinedText(g, pictureDrawBounds, Me.fontHeightValue(1), carriedText, carriedFont, carriedContrast, carriedWidth, lineText, Me.itemCountFont, If(Not LowlightTextColor.IsEmpty, -1, 45), TextRendering.MeasureText(lineText, Me.itemCountFont).Width, Me.textOverflowTrimStyle, True)
                                Else
                                    Dim lineTextWidth As Integer = TextRendering.MeasureText(lineText, lineTextFont).Width
                                    ' Without merging, each line is drawn alone on its own row. A
                                    ' line wider than the row switches to left alignment so its
                                    ' start stays in view.
                                    If Not Me.textMergeAllowed Then
                                        Dim alignment As ContentAlignment = MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign
                                        If lineTextWidth > pictureDrawBounds.Width Then alignment = ContentAlignment.MiddleLeft
                                        TextRendering.DrawText(g, lineText, lineTextFont, TextColors.ContrastColor(Me.textContrast(i) / 100), TextColors.BackColor,
                                                               New Rectangle(pictureDrawBounds.X, pictureDrawBounds.Y, pictureDrawBounds.Width, Me.fontHeightValue(i)),
                                                               alignment, TextPaddingStyle.Standard, textOverflowTrimStyle)
                                    Else
                                        Dim combinedWidth As Integer = (carriedWidth + lineTextWidth)
                                        ' The carried text plus this whole line fits, or this line
                                        ' must end its row, so both are drawn together and the
                                        ' carry is cleared.
                                        If combinedWidth <= pictureDrawBounds.Width OrElse Me.forceEndWrap(i) Then
                                            DrawCombinedText(g, pictureDrawBounds, Me.fontHeightValue(i), carriedText, carriedFont, carriedContrast, carriedWidth, lineText, lineTextFont,
                                                             Me.textContrast(i), lineTextWidth, Me.textOverflowTrimStyle, False)
                                            carriedText = Nothing
                                            carriedWidth = 0
                                            ' The carry contrast resets to 100, a full-contrast
                                            ' default for the next carry.
                                            carriedContrast = 100
                                        Else
                                            Dim offset As Integer
                                            ' The carried text alone fills the row, so none of
                                            ' lineText is placed on it. All of lineText becomes the
                                            ' next carry.
                                            If carriedWidth >= pictureDrawBounds.Width Then
                                                offset = 0
                                            Else
                                                Dim left As Integer = 0
                                                Dim right As Integer = lineText.Length
                                                ' Binary search for the longest prefix of lineText
                                                ' that fits after the carried text. It stops early on an
                                                ' exact fit, or when left and right are adjacent,
                                                ' leaving offset at the last length that fitted.
                                                While True
                                                    ' Example: "Hello World" (11 chars) with no carry.
                                                    ' Midpoint 5 ("Hello") fits, so left becomes 5; 8
                                                    ' fits, left becomes 8; 9 is too wide, right becomes
                                                    ' 9; the next midpoint is 8, equal to left, so the
                                                    ' search stops at 8.
                                                    offset = left + (right - left) \ 2
                                                    If offset = left Then Exit While
                                                    combinedWidth = carriedWidth + TextRendering.MeasureText(lineText.Substring(0, offset), lineTextFont).Width
                                                    If combinedWidth < pictureDrawBounds.Width Then
                                                        left = offset
                                                    ElseIf combinedWidth = pictureDrawBounds.Width Then
                                                        Exit While
                                                    Else
                                                        right = offset
                                                    End If
                                                End While
                                            End If
                                            ' The midpoint never reaches right, so offset stays
                                            ' below lineText.Length and lineText(offset) is in range.
                                            ' When lineText is empty or the carried text already
                                            ' fills the row, offset is 0 and no word search is
                                            ' done.
                                            If offset > 0 AndAlso Not lineText(offset) = " "c Then
                                                ' Splitting mid-word is avoided when possible. From
                                                ' the example offset 8 ('r'), the space before is at
                                                ' 5 and the end of text is at 11; the word is 11-5-1
                                                ' = 5 chars, so if that is within wordBreakCharCount
                                                ' the break moves back to offset 6.
                                                Dim originalOffset As Integer = offset
                                                Dim spaceBefore, spaceAfter As Integer
                                                ' Scans back from the split for the nearest space,
                                                ' ending at -1 when there is none.
                                                spaceBefore = originalOffset
                                                While spaceBefore >= 0
                                                    If lineText(spaceBefore) = " "c Then Exit While
                                                    spaceBefore -= 1
                                                End While
                                                ' Scans forward to the next space, or to the string
                                                ' length when there is none.
                                                spaceAfter = originalOffset
                                                While spaceAfter < lineText.Length
                                                    If lineText(spaceAfter) = " "c Then Exit While
                                                    spaceAfter += 1
                                                End While
                                                ' Words longer than wordBreakCharCount keep the
                                                ' measured mid-word split instead of moving whole to
                                                ' the next row.
                                                If spaceAfter - spaceBefore - 1 <= Me.wordBreakCharCount Then offset = spaceBefore + 1
                                                ' No space before the break leaves spaceBefore at -1 and
                                                ' offset at 0. Fall back to the measured split so
                                                ' this row still gets some text.
                                                If offset <= 0 Then offset = originalOffset
                                            End If
                                            ' The fitted part is trimmed and measured again so the
                                            ' drawn width matches the text actually placed; in the
                                            ' example "Hello " becomes "Hello" and "World" is
                                            ' carried.
                                            Dim fittedText As String = lineText.Substring(0, offset).TrimEnd()
                                            lineTextWidth = TextRendering.MeasureText(fittedText, lineTextFont).Width
                                            DrawCombinedText(g, pictureDrawBounds, Me.fontHeightValue(i), carriedText, carriedFont, carriedContrast, carriedWidth, fittedText, lineTextFont, Me.textContrast(i),
                                                             lineTextWidth, Me.textOverflowTrimStyle, False)
                                            ' The rest of this line is carried to the start of the
                                            ' next row, in this line's font and contrast.
                                            carriedText = lineText.Substring(offset).TrimStart()
                                            carriedFont = lineTextFont
                                            carriedContrast = Me.textContrast(i)
                                            ' The carry width includes room for the ": " drawn
                                            ' after carried text, less 4 scaled pixels, so the
                                            ' next line starts just after the colon.
                                            carriedWidth = TextRendering.MeasureText(carriedText + ": ", carriedFont).Width - Display.DpiScaledPx(4)
                                        End If
                                    End If
                                    ' The row advances by this line's height even when part of the
                                    ' line was carried, so the carry lands on the next line's row.
                                    pictureDrawBounds.Y += Me.fontHeightValue(i)
                                End If
                            End If
                        Next
                    End SyncLock
                End Sub

                ''' <summary>
                ''' Draws a group header: the group id goes into the first line's first rule and the
                ''' count text into the second line's first rule, then the template is drawn with no
                ''' file. Slot 0 must hold a template with at least one rule.
                ''' </summary>
                Public Sub DrawTemplate(ByVal g As Graphics, ByVal pt As Point, ByVal groupId As String, ByVal countOverrideText As String, ByVal underline As Boolean, ByVal outlineOnly As Boolean)
                    SyncLock resourceLock ' needed to protect mutable variables when drawing asynchronously
                        ' These writes and the draw below sit in one lock, so another thread
                        ' cannot swap the header text between writing it and drawing it. SyncLock
                        ' is re-entrant on the same thread, so the nested DrawTemplate lock does
                        ' not block.
                        Me.templateLines(0).Rules(0).Text = groupId
                        If Me.templateLines(1) IsNot Nothing AndAlso Me.templateLines(1).Rules.Length > 0 Then Me.templateLines(1).Rules(0).Text = countOverrideText
                        ' An underlined small font marks the count as clickable when underline is
                        ' set.
                        Me.itemCountFont = If(underline, Fonts.SmallUnderline, Fonts.Small)
                        Me.DrawTemplate(g, pt, Nothing, outlineOnly)
                    End SyncLock
                End Sub

                ''' <summary>
                ''' Draws an optional carried fragment followed by a line's text within one row of
                ''' the given height. When the two are too wide, the carry is drawn at the left and
                ''' the line text fills what is left; when they fit, both are placed together,
                ''' left-inset or centred.
                ''' </summary>
                Private Sub DrawCombinedText(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal lineHeight As Integer,
                                             ByVal carriedText As String, ByVal carriedFont As Font, ByVal carriedContrast As Integer, ByVal carriedWidth As Integer,
                                             ByVal lineText As String, ByVal lineTextFont As Font, ByVal lineTextContrast As Integer, ByVal lineTextWidth As Integer,
                                             ByVal textOverflowTrimStyle As TextTrimStyle, ByVal fitItemCount As Boolean)
                    bounds.Height = lineHeight
                    ' Too wide for the row: the carry is drawn first, then the line text in
                    ' whatever width remains.
                    If carriedWidth + lineTextWidth >= bounds.Width Then
                        If carriedText IsNot Nothing Then
                            ' For the item count, the carry gives up the count's width plus a 6
                            ' pixel gap. The count is then drawn clipped to its exact width,
                            ' lowered by itemCountYAdj and at small font height, so it sits
                            ' right-aligned on the same baseline.
                            If fitItemCount Then
                                bounds.Width -= (lineTextWidth + Display.DpiScaledPx(6))
                                TextRendering.DrawText(g, carriedText, carriedFont, TextColors.ContrastColor(carriedContrast / 100), TextColors.BackColor, bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, textOverflowTrimStyle)
                                textOverflowTrimStyle = TextTrimStyle.Clip
                                bounds.X += bounds.Width + Display.DpiScaledPx(6)
                                bounds.Width = lineTextWidth
                                bounds.Y += Me.itemCountYAdj
                                bounds.Height = Display.SmallFontHeight
                            Else
                                ' The colon is added only when line text follows the carry; the
                                ' line text then starts carriedWidth further right, in the plain
                                ' fore colour.
                                TextRendering.DrawText(g, If(lineText.Length = 0, carriedText, carriedText + ":"), carriedFont, TextColors.ContrastColor(carriedContrast / 100), TextColors.BackColor, bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, textOverflowTrimStyle)
                                bounds.X += carriedWidth
                                bounds.Width -= carriedWidth
                            End If
                        End If
                        TextRendering.DrawText(g, lineText, lineTextFont, TextColors.ForeColor, TextColors.BackColor, bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, textOverflowTrimStyle)
                    Else
                        ' When everything fits, left alignment uses a 2 pixel inset, and other
                        ' alignments centre the pair: a 120 pixel row with a 30 pixel carry and 50
                        ' pixel text gives (120-30-50)\2 = 20.
                        Dim offset As Integer = If(MusicBee.Settings.PanelConfiguration.ArtworkPanel.PictureTextAlign = ContentAlignment.MiddleLeft, Display.DpiScaledPx(2), (bounds.Width - carriedWidth - lineTextWidth) \ 2)
                        bounds.X += offset
                        bounds.Width -= offset
                        If carriedText IsNot Nothing Then
                            ' Everything fits, so both parts are clipped rather than trimmed. The
                            ' item count is lowered to the group-name baseline only when a carried
                            ' name precedes it.
                            TextRendering.DrawText(g, If(lineText.Length = 0, carriedText, carriedText + ":"), carriedFont, TextColors.ContrastColor(carriedContrast / 100), TextColors.BackColor, bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.Clip)
                            bounds.X += carriedWidth
                            bounds.Width -= carriedWidth
                            If fitItemCount Then
                                bounds.Y += Me.itemCountYAdj
                                bounds.Height = Display.SmallFontHeight
                            End If
                        End If
                        ' A contrast of -1 selects the lowlight colour; any other value is a
                        ' percentage passed to ContrastColor.
                        TextRendering.DrawText(g, lineText, lineTextFont, If(lineTextContrast = -1, LowlightTextColor, TextColors.ContrastColor(lineTextContrast / 100)), TextColors.BackColor, bounds, ContentAlignment.MiddleLeft, TextPaddingStyle.Standard, TextTrimStyle.Clip)
                    End If
                End Sub
            End Class

            Partial Private Class PicturesCacheManager

                ''' <summary>
                ''' Shared by every instance, so a refresh of the artist thumbnail cache is recorded
                ''' once for all panels.
                ''' </summary>
                Private Shared artistThumbCacheRefreshed As Boolean = False
                ''' <summary>
                ''' Created unsignalled; it is disposed in Dispose only after Abort has run.
                ''' </summary>
                Public SuspendLookup As New System.Threading.ManualResetEvent(False)
                Private filesLock As Object = New Object
                Private rebuildExistingCache As Boolean = False
                Private artistThumbRefreshLock As Object = New Object
                ''' <summary>
                ''' Created with due time and period of -1, the infinite timeout, so the timer does
                ''' not fire until it is changed.
                ''' </summary>
                Private suspendLookupDelay As New System.Threading.Timer(AddressOf suspendLookupDelay_Tick, Nothing, -1, -1)
                ''' <summary>
                ''' Besides holding pending oversized pictures, this list is the lock object Abort
                ''' uses around the rescan thread.
                ''' </summary>
                Private oversizedPictures As New List(Of KeyValuePair(Of String, MediaFile))
                ''' <summary>
                ''' Files completed during a rebuild, keyed by URL regardless of case.
                ''' </summary>
                Private rebuildCompletedFiles As New Dictionary(Of Url, MediaFile)(UrlComparer.OrdinalIgnoreCase)
                ''' <summary>
                ''' Artist names completed during a rebuild, compared regardless of case.
                ''' </summary>
                Private rebuildCompletedArtists As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                Public Sub New(ByVal parent As PicturesDisplayPanel)
                    Me.parent = parent
                End Sub

                ''' <summary>
                ''' Order matters: the delay timer is disposed first so it queues no new callbacks,
                ''' the worker threads are aborted next, and the wait handle is disposed last.
                ''' </summary>
                Public Sub Dispose()
                    suspendLookupDelay.Dispose()
                    Abort()
                    SuspendLookup.Dispose()
                End Sub

                ''' <summary>
                ''' Stops whichever worker threads are still running and clears their references, so
                ''' a second call finds nothing to abort.
                ''' </summary>
                Public Sub Abort()
                    ' The rescan thread is checked and stopped under the oversized-pictures lock;
                    ' the cache builder thread below is stopped outside any lock.
                    SyncLock oversizedPictures
                        If rescanArtworkThread IsNot Nothing AndAlso rescanArtworkThread.IsAlive Then
                            rescanArtworkThread.Abort()
                            rescanArtworkThread = Nothing
                        End If
                    End SyncLock
                    If cacheBuilderThread IsNot Nothing AndAlso cacheBuilderThread.IsAlive Then
                        cacheBuilderThread.Abort()
                        cacheBuilderThread = Nothing
                    End If
                End Sub

            End Class
        End Class
    End Class
End Class
