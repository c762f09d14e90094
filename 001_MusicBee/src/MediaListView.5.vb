' Draws and measures the parts of each media list row that sit outside plain column text. For each
' row it picks one icon for the left padding: the playing indicator, a queue number or skip
' marker, a source category, an alert, a web link, or an album expand/collapse glyph. It also
' places album artwork and works out how many rows each picture needs, rebuilding the panel when
' column width changes alter that count. It builds a count, size and duration summary for the
' selected or displayed files, and shows hover tooltips for text that does not fit. Shared state
' includes backingFileList, consolidatedAlbums, cached icon bitmaps and the stored
' minRowsPerPicture values.
Imports System.Drawing.Imaging
Imports MusicBee.Controls
Imports MusicBee.Media

Partial Friend Class MediaListView
    Inherits MusicBee.Controls.ListView
    Implements IMediaFileGrid

    Protected Partial Class MediaListViewGrid
        Inherits MusicBee.Controls.ListView.VirtualListViewGrid

        ''' <summary>
        ''' Draws the file info alert icon if needed on left padding of list view.
        ''' </summary>
        Private Function DrawStatusAlertIcon(g As Graphics, pt As Point, rowIndex As Integer, colIndex As Integer, isSelected As Boolean) As Boolean
            ' Rows with no file draw nothing and return False; every branch that draws returns
            ' True at the end.
            Dim file = backingFileList(rowIndex).File
            If file Is Nothing Then Return False
            ' The playing indicator belongs only to the current track's row, and only once
            ' playback has actually started.
            Dim drawAlert = rowIndex = currentPlayingTrackIndex AndAlso Player.PlayHasStarted
            Dim skipIndex As Integer
            Dim queueIndex As Integer
            ' Queue and skip positions are looked up only in Now Playing when upcoming tracks are
            ' hidden; elsewhere both are -1, which means no marker to the later branch.
            If Not drawAlert AndAlso Settings.ContentLocation.Type = ContentType.NowPlaying AndAlso Not Settings.NowPlayingShowUpcoming Then
                ' When the source list is filtered the lookup uses the file object; otherwise it
                ' uses the row's SourceIndex into the source list.
                If sourceFilesFiltered Then
                    skipIndex = PlayManager.GetSkipIndexOf(file)
                    queueIndex = PlayManager.GetQueueIndexOf(file)
                Else
                    Dim index = backingFileList(rowIndex).SourceIndex
                    skipIndex = PlayManager.GetSkipIndexOf(index)
                    queueIndex = PlayManager.GetQueueIndexOf(index)
                End If
            Else
                skipIndex = -1
                queueIndex = -1
            End If

            ' The offset centres a standard icon vertically in the row. For example, with
            ' ItemHeight 20 and IconSize 16 the integer division gives (20 - 16) \ 2 = 2px from
            ' the top.
            Dim offset As Point
            If Settings.ListType = MediaListType.Thumbnail Then
                offset = New Point(pt.X - 1, pt.Y + (Display.DefaultFontHeight - Display.IconSize) \ 2 + Display.DpiScaledPx(If(MusicBee.Settings.PanelConfiguration.PlayingTracks.SideBar.ThumbSize <> PictureSize.Large, 4, 7)))
            Else
                ' Only column 0 gets a horizontal nudge: 2px when columns are padded on both
                ' sides, otherwise 1px.
                offset = New Point(pt.X + If(colIndex = 0, If(parent.ColumnPadding = MusicBee.ColumnPadding.LeftAndRight, 2, 1), 0), pt.Y + (ItemHeight - Display.IconSize) \ 2)
            End If

            If Settings.ContentLocation.Type = ContentType.Podcast Then
                offset.X += Display.DpiScaledPx(4)
            Else
                If Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                    offset.X += Display.DpiScaledPx(1)
                End If
            End If
            If Display.IsHighDpi Then offset.Y += Display.DpiScaledPx(1)

            If drawAlert Then
                Dim offsetf = CType(offset, PointF)
                ' Unless the playing image has been overridden, a third of a pixel is added to
                ' shift the built-in image down slightly; this is why a PointF copy is used.
                If Not ImageGallery.PlayingAlertOverriden Then offsetf.Y += 0.33!
                If IsTransparentBackground Then
                    ' On transparent backgrounds the playing and paused icons are recoloured to
                    ' the default foreground once and cached. Both are created together, so a null
                    ' check on one covers both.
                    If playingCustomIcon Is Nothing Then
                        playingCustomIcon = ImagingHelper.RemapColors(ImageGallery.PlayingAlert, RowColors.Default.ForeColor, False)
                        playPausedCustomIcon = ImagingHelper.RemapColors(ImageGallery.PlayingAlertPaused, RowColors.Default.ForeColor, False)
                    End If
                    g.DrawImage(If(Player.PlayState = PlayState.Paused, playPausedCustomIcon, playingCustomIcon), New PointF(offsetf.X - Display.DpiScaledPx(2), offsetf.Y))
                Else
                    ' The highlighted playing variant is used only for a focused, selected row
                    ' outside the large album-and-tracks layout.
                    If isSelected AndAlso Focused AndAlso Settings.ListType <> MediaListType.LargeAlbumAndTracks Then
                        g.DrawImage(If(Player.PlayState = PlayState.Paused, ImageGallery.PlayingAlertHighlightedPaused, ImageGallery.PlayingAlertHighlighted), offsetf)
                    Else
                        g.DrawImage(If(Player.PlayState = PlayState.Paused, ImageGallery.PlayingAlertPaused, ImageGallery.PlayingAlert), offsetf)
                    End If
                End If
            ElseIf Settings.ContentLocation.Type = ContentType.SearchResults Then
                ' Search results show which library the file comes from rather than any alert,
                ' pulled 2px left in the first column.
                If colIndex = 0 Then offset.X -= 2
                Select Case file.Category
                    Case MediaCategory.AudioBook
                        g.DrawImage(ImageGallery.AudioBooksNode, offset)
                    Case MediaCategory.Inbox
                        g.DrawImage(ImageGallery.InboxNode, offset)
                    Case Else
                        g.DrawImage(ImageGallery.MusicLibraryNode, offset)
                End Select
            ElseIf queueIndex <> -1 OrElse skipIndex <> -1 Then
                ' The queue/skip badge background is built once: 13 scaled px wide, one font
                ' height tall, filled with the highlight colour and given a border at 0.8 of it.
                If playStatusBackground Is Nothing Then
                    playStatusBackground = New Bitmap(Display.DpiScaledPx(13), Display.DefaultFontHeight, PixelFormat.Format32bppPArgb)
                    Using gColourBackground = Graphics.FromImage(playStatusBackground)
                        gColourBackground.Clear(RowColors.Highlight.BackColor)
                        Using borderPen As New Pen(RowColors.Highlight(0.8))
                            gColourBackground.DrawRectangle(borderPen, New Rectangle(0, 0, playStatusBackground.Width - 1, Display.DefaultFontHeight - 1))
                        End Using
                    End Using
                End If
                ' The badge is positioned from pt, not from offset, so none of the icon
                ' adjustments above apply to it.
                If Settings.ListType <> MediaListType.SmallAlbumAndTracks Then
                    pt.X += Display.DpiScaledPx(1)
                Else
                    pt.X += Display.DpiScaledPx(3)
                End If
                ' The badge is centred vertically. For example, with ItemHeight 20 and a badge
                ' height of 15, (20 - 15 - 1) \ 2 = 2.
                pt.Y += (ItemHeight - playStatusBackground.Height - 1) \ 2
                g.DrawImage(playStatusBackground, pt)

                ' A skipped but unqueued file gets a horizontal dash. A queued file shows its
                ' 1-based position, so queueIndex 0 draws "1".
                If queueIndex = -1 Then
                    Using p As New Pen(RowColors.Highlight(0.5), Display.DpiScaledPx(2))
                        g.DrawLine(p, pt.X + 2.5! * Display.DpiScale, pt.Y + playStatusBackground.Height / 2.0! + 0.5!, pt.X + Display.DpiScaledPx(10), pt.Y + playStatusBackground.Height / 2.0! + 0.5!)
                    End Using
                Else
                    RowColors.Highlight.DrawText(g, (queueIndex + 1).ToString(), Fonts.Tiny, New Rectangle(pt.X + 1, pt.Y + 1, Display.DpiScaledPx(11), playStatusBackground.Height - 2), ContentAlignment.MiddleCenter, TextPaddingStyle.None, TextTrimStyle.Clip, 1)
                End If
            ElseIf statusAlertFieldHandler IsNot Nothing AndAlso Not String.IsNullOrEmpty(statusAlertFieldHandler(backingFileList(rowIndex).File)) Then
                g.DrawImage(ImageGallery.FileInfoAlert, offset)
            ElseIf file.Alert = MediaFileAlert.SoundCloudIndicator AndAlso (Settings.ContentLocation.Type = ContentType.TrackSearch OrElse Settings.ContentLocation.Type = ContentType.NowPlaying) Then
                offset.X += 1
                offset.Y += 3
                ' The download variant of the SoundCloud icon is chosen when the file has a
                ' non-empty download URL tag.
                g.DrawImage(If(file(TagCode.FileDownloadUrl).Length = 0, ImageGallery.SoundCloud12x12, ImageGallery.SoundCloud12x12Download), offset)
            ElseIf file.IsInInbox AndAlso file.IsDuplicate Then
                g.DrawImage(ImageGallery.FileInfoAlert, offset)
            ElseIf file.Alert = MediaFileAlert.Downloading Then
                g.DrawImage(ImageGallery.Downloading, offset)
            ElseIf file.Alert <> MediaFileAlert.None AndAlso (Settings.ContentLocation.Type = ContentType.Podcast OrElse file.Alert = MediaFileAlert.Information) Then
                Dim alertImage As Bitmap
                Select Case file.Alert
                    Case MediaFileAlert.DownloadNewReady
                        alertImage = ImageGallery.DownloadNewReady

                    Case MediaFileAlert.WebIndicator
                        offset.X += 1
                        offset.Y += 2
                        alertImage = ImageGallery.Website12x12

                    Case Else
                        alertImage = ImageGallery.FileInfoAlert
                End Select
                g.DrawImage(alertImage, offset)
            ElseIf file.Url.Scheme = UrlScheme.Web AndAlso Not file.IsPodcast AndAlso Not file.IsContinuousStream Then
                offset.X += 1
                offset.Y += 2
                g.DrawImage(If(FileHelper.IsItunesStoreLink(file.Url), ImageGallery.Itunes12x12, ImageGallery.Website12x12), offset)
            ElseIf Not Settings.ConsolidateAlbums OrElse Not consolidatedAlbums(rowIndex).IsAlbum Then
                Return False
            Else
                g.DrawImage(If(consolidatedAlbums(rowIndex).Expanded, ImageGallery.Collapse, ImageGallery.Expand), New Point(pt.X + Display.DpiScaledPx(5), pt.Y + (ItemHeight - Display.DpiScaledPx(10)) \ 2))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Artwork is offset from the top-left of its first row's bounds by list type; list types
        ''' not listed here use the bounds location unchanged.
        ''' </summary>
        Protected Overrides ReadOnly Property PictureLocation(pictureTopRowIndex As Integer) As Point
            Get
                Dim loc = ItemBounds(pictureTopRowIndex).Location
                Select Case Settings.ListType
                    Case MediaListType.Thumbnail
                        loc.X += Display.DpiScaledPx(4)
                        loc.Y += Display.DpiScaledPx(If(Settings.CompressVerticalSpacing, 1, 3))
                    Case MediaListType.TrackDetail
                        If Settings.ContentLocation.Type <> ContentType.Radio AndAlso MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Small Then
                            loc.X += Display.DpiScaledPx(3)
                            loc.Y += 1
                        Else
                            loc.X += Display.DpiScaledPx(4)
                            loc.Y += Display.DpiScaledPx(3)
                        End If
                    Case MediaListType.SmallAlbumAndTracks
                        loc.X += Display.DpiScaledPx(4)
                        loc.Y += Display.DpiScaledPx(6)
                End Select
                Return loc
            End Get
        End Property

        ''' <summary>
        ''' The placeholder album icon is a cached GDI bitmap sized ItemHeight - 2. For example,
        ''' rows 22px high give a 20px icon. It is rebuilt when its handle is zero or the row height
        ''' has changed, and the lock keeps rebuild and render from interleaving.
        ''' </summary>
        Private Sub DrawUnknownAlbumThumbIcon(g As Graphics, offset As Point)
            Dim iconSize = ItemHeight - 2
            SyncLock unknownAlbumThumbIconLock
                If unknownAlbumThumbIcon.Handle = IntPtr.Zero OrElse unknownAlbumThumbIcon.Width <> iconSize Then
                    unknownAlbumThumbIcon.Dispose()
                    Using bmp As New Bitmap(iconSize, iconSize, PixelFormat.Format32bppPArgb)
                        Using bg = Graphics.FromImage(bmp)
                            ImageGenerator.DrawUnknownAlbumThumbIcon(bg, New Rectangle(0, 0, iconSize, iconSize), RowColors.Default)
                            unknownAlbumThumbIcon = New Win32.GdiBitmap(bmp)
                        End Using
                    End Using
                End If
                unknownAlbumThumbIcon.Render(g, offset)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns a possibly fractional row count. Callers truncate it and use the fractional part
        ''' to decide on partial-line layouts.
        ''' </summary>
        Private Function GetMinRowsPerPicture() As Double
            Dim minRows As Double
            Select Case Settings.ListType
                Case MediaListType.SmallAlbumAndTracks, MediaListType.LargeAlbumAndTracks
                    If Settings.ListType = MediaListType.SmallAlbumAndTracks OrElse Settings.AlbumAndTracksLayout.TextOnRight Then
                        ' Text starts from a padding of 6 scaled px in the small layout and 3 in
                        ' the large one, then up to seven picture field slots (0 to 6) add their
                        ' heights.
                        Dim textHeight As Integer = Display.DpiScaledPx(If(Settings.ListType = MediaListType.SmallAlbumAndTracks, 6, 3))
                        For i As Integer = 0 To 6
                            Dim code As TagCode = GetPictureFieldCode(i)
                            If Fields.GetDataType(code) = DataType.Rating Then
                                'different font size for ratings, and using actual height instead of height in lines
                                textHeight += Display.DefaultFontHeight + Display.DpiScaledPx(1)
                            ElseIf code <> TagCode.None Then
                                Dim fieldFont As Font = GetPictureFieldFont(i)
                                Dim fontHeight As Integer
                                If fieldFont Is Nothing Then
                                    fieldFont = Fonts.Default
                                    fontHeight = Display.DefaultFontHeight
                                Else
                                    fontHeight = Display.GetFontHeight(fieldFont)
                                End If
                                fontHeight += Display.DpiScaledPx(1)
                                If Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                                    textHeight += fontHeight
                                Else
                                    ' In the large layout each field occupies at least one full
                                    ' row, and a taller font adds its excess over the default
                                    ' font. For example, with ItemHeight 20 and default height 15,
                                    ' a field 19px tall takes 20, while one 25px tall takes 25 +
                                    ' 20 - 15 = 30.
                                    textHeight += If(fontHeight <= ItemHeight, ItemHeight, fontHeight + ItemHeight - Display.DefaultFontHeight)
                                End If
                            End If
                        Next

                        If Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                            ' Small layout example: textHeight 45 with ItemHeight 20 gives 2.25,
                            ' which is raised to the 2.5 minimum and rounded up to 3. If 3 rows
                            ' less the 4px margin is 56px and Width is 400, then 56/400 = 0.14 <
                            ' 0.2, so 4 rows are used.
                            Dim minPictureRows = textHeight / ItemHeight
                            If minPictureRows < 2.5 Then
                                minPictureRows = 2.5
                            End If
                            minPictureRows = Math.Ceiling(minPictureRows)
                            Dim minimumHeight As Integer = CInt(minPictureRows) * ItemHeight - Display.DpiScaledPx(4)
                            If minPictureRows <= 3 AndAlso minimumHeight / Width < 0.2 Then minPictureRows = 4
                            minRows = minPictureRows
                        Else
                            ' Text rows are biased up by almost one row before dividing. The
                            ' larger of the text rows and the artwork rows (artwork height derived
                            ' from column 0's width) wins.
                            Dim minTextHeight = (textHeight + ItemHeight - 1) / ItemHeight
                            Dim minArtworkHeight = (If(showGroupingHeader, 0, Display.DpiScaledPx(2)) + parent.Columns(0).Width - Display.DpiScaledPx(18) + ItemHeight - Display.DpiScaledPx(If(showGroupingHeader, 8, 2)) + Display.DpiScaledPx(2)) / ItemHeight
                            minRows = If(minTextHeight > minArtworkHeight, minTextHeight, minArtworkHeight)
                        End If
                    Else
                        ' Text below the picture: the rows must cover the artwork, the stacked
                        ' field heights and a partialLineGap fraction of a row. Ratings count as
                        ' one full row each.
                        Dim totalTextHeight As Integer
                        For i As Integer = 0 To 6
                            Dim code = GetPictureFieldCode(i)
                            If code = TagCode.None Then Continue For
                            If Fields.GetDataType(code) = DataType.Rating Then
                                totalTextHeight += ItemHeight
                            Else
                                Dim fieldFont As Font = GetPictureFieldFont(i)
                                If fieldFont Is Nothing Then fieldFont = Fonts.Default
                                totalTextHeight += Display.GetFontHeight(fieldFont)
                            End If
                        Next

                        minRows = (If(showGroupingHeader, 0, Display.DpiScaledPx(2)) + (parent.Columns(0).Width - Display.DpiScaledPx(18)) + Display.DpiScaledPx(6) + totalTextHeight + ItemHeight * partialLineGap + Display.DpiScaledPx(2)) / ItemHeight
                    End If
                Case Else
                    ' Other layouts use fixed minimums: 2 rows for radio, 1 for small pictures,
                    ' otherwise 3.
                    minRows = If(Settings.ContentLocation.Type = ContentType.Radio, 2.0, If(MusicBee.Settings.PanelConfiguration.MainPanel.PictureSize = PictureSize.Small, 1.0, 3.0))
            End Select
            Return minRows
        End Function

        Public Sub OnColumnWidthChanged(e As ColumnWidthChangedEventArgs)
            ' AndAlso binds tighter than OrElse, so column 0 always triggers a refit, while column
            ' 1 does so only when text sits to the right of the artwork.
            If Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso (e.ColumnIndex = 0 OrElse e.ColumnIndex = 1 AndAlso Settings.AlbumAndTracksLayout.TextOnRight) Then
                RefitAlbumAndTracksArtwork()
            End If
        End Sub

        Public Sub RefitAlbumAndTracksArtwork()
            Dim newWidth As Integer = parent.Columns(0).Width
            If Settings.AlbumAndTracksLayout.TextOnRight Then newWidth += parent.Columns(1).Width
            ' With text on the right, the refit is skipped unless column 0's width or the combined
            ' width differs from the stored artworkColumnWidth and artworkColumnsSize.
            If Not Settings.AlbumAndTracksLayout.TextOnRight OrElse parent.Columns(0).Width <> artworkColumnWidth OrElse newWidth <> artworkColumnsSize.Width Then
                UpdatePictureSize()
                If Not parent.DisableLayoutReload AndAlso SourceFiles.Length > 0 Then
                    Dim newMinRowsPerPictureUnrounded = GetMinRowsPerPicture()
                    ' A change in the whole-row count changes the layout, so the panel is rebuilt.
                    Dim newMinRowsPerPicture As Integer = Math.Truncate(newMinRowsPerPictureUnrounded)
                    If newMinRowsPerPicture <> minRowsPerPicture Then
                        RebuildPanel(Nothing)
                    ElseIf Not showGroupingHeader AndAlso Not Settings.AlbumAndTracksLayout.TextOnRight AndAlso (newMinRowsPerPictureUnrounded - newMinRowsPerPicture <= partialLineGap AndAlso minRowsPerPictureUnrounded - minRowsPerPicture > partialLineGap OrElse newMinRowsPerPictureUnrounded - newMinRowsPerPicture > partialLineGap AndAlso minRowsPerPictureUnrounded - minRowsPerPicture <= partialLineGap) Then   ' new or old minimum is on a partial line boundary, rebuild
                        RebuildPanel(Nothing)
                    Else
                        ' If neither the whole count nor the partial-line side has changed, a
                        ' repaint is enough.
                        MyBase.Invalidate()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Empty lists and radio return an empty summary.
        ''' </summary>
        Public Function GetFileSummary(totalFilesOnly As Boolean) As String
            If SourceFiles.Length = 0 Then Return ""
            If Settings.ContentLocation.Type = ContentType.Radio Then Return ""

            Try
                Dim totalDuration As Long = 0, totalSize As Double = 0, numFiles As Integer = 0

                Dim contentNoun = ItemType.File
                ' Every file passed in is counted, but duration and size are summed only for local
                ' or CD files, or files with no location.
                Dim analyserDelegate As New CountFileDelegate(
                    Sub(file)
                        numFiles += 1
                        If (FileHelper.IsLocalOrCD(file.Url.Scheme)) Or file.Url.Location Is Nothing Then
                            totalDuration += file.Duration.MilliSeconds
                            totalSize += file.FileSize
                        End If
                    End Sub
                    )

                ' With more than one row selected, only selected rows count. A collapsed album
                ' contributes all its files, and files hidden by album compression count through
                ' hiddenSelectedIndices.
                If SelectedIndices.Count > 1 AndAlso Not totalFilesOnly Then
                    ' get summary for the selected files only
                    Dim selectedEnumerator = SelectedIndices.GetEnumerator(False)
                    While selectedEnumerator.MoveNext()
                        Dim selectedIndex As Integer = selectedEnumerator.Current
                        If Settings.ConsolidateAlbums Then
                            Dim selectedAlbumFiles = consolidatedAlbums(selectedIndex)
                            If selectedAlbumFiles.IsAlbumNotExpanded Then

                                For Each file In selectedAlbumFiles.Files
                                    analyserDelegate.Invoke(file)
                                Next

                                Continue While
                            End If
                        End If

                        If backingFileList(selectedIndex).IsFileDisplayed Then
                            analyserDelegate.Invoke(backingFileList(selectedIndex).File)
                        End If
                    End While

                    If compressAlbumFiles Then
                        For Each selectedIndex As Integer In hiddenSelectedIndices
                            For Each file In GetHiddenFiles(selectedIndex)
                                analyserDelegate.Invoke(file)
                            Next
                        Next
                    End If
                Else
                    ' not sure exactly what is selected
                    If Settings.ConsolidateAlbums Then
                        ' When albums are consolidated the noun becomes album and numFiles is
                        ' overwritten with the number of albums that have files. Size and duration
                        ' are still summed over every file.
                        contentNoun = ItemType.Album
                        Dim total = 0
                        For index = 0 To consolidatedAlbums.Count - 1
                            If consolidatedAlbums(index).Files Is Nothing Then Continue For
                            total += 1
                            For Each file In consolidatedAlbums(index).Files
                                analyserDelegate.Invoke(file)
                            Next
                        Next
                        numFiles = total
                    Else
                        For index = 0 To backingFileList.Length - 1
                            If backingFileList(index).IsFileDisplayed Then
                                analyserDelegate.Invoke(backingFileList(index).File)
                            End If
                        Next
                        If compressAlbumFiles Then
                            For index = 0 To hiddenFileIndices.Length - 1
                                For Each file In hiddenFiles(index)
                                    analyserDelegate.Invoke(file)
                                Next
                            Next
                        End If
                    End If
                End If

                ' The result is an optional selection prompt, then count, size, and two duration
                ' forms (hours format and rounded), each duration preceded by a vbNullChar marker.
                Return If(SelectedIndices.Count > 1 AndAlso Not totalFilesOnly, selectedPrompt, "") + StringHelper.GetCountPrompt(contentNoun, numFiles) + Localisation.Separator + StringHelper.FileSizeToString(totalSize) + Localisation.Separator + vbNullChar + Duration.ToString(totalDuration, TimeFormatFlags.HoursFormat) + vbNullChar + Duration.ToString(totalDuration, TimeFormatFlags.Rounded)
            Catch ex As Exception
            End Try

            ' Any exception while summarising is swallowed and yields an empty summary.
            Return ""
        End Function

        ''' <summary>
        ''' Tooltips appear only over a displayed file's sub-item, and only when the list has
        ''' fields.
        ''' </summary>
        Protected Overrides Sub OnMouseHover(e As MouseEventArgs)
            Dim hitInfo = GetHitInformation(e.Location)
            If hitInfo.SubItem Is Nothing OrElse Not backingFileList(hitInfo.ItemIndex).IsFileDisplayed OrElse Settings.Fields.Length = 0 Then Return

            If Settings.ListType = MediaListType.Thumbnail Then
                Dim file = backingFileList(hitInfo.ItemIndex).File
                Dim textSize = ClientSize
                ' Thumbnail text width is the client width less the picture (one ItemHeight) and 7
                ' scaled px, and a further 13 scaled px on the playing row for its indicator.
                Dim maxWidth = textSize.Width - ItemHeight - Display.DpiScaledPx(7)
                If hitInfo.ItemIndex = currentPlayingTrackIndex AndAlso Player.PlayHasStarted Then
                    maxWidth -= Display.DpiScaledPx(13)
                End If
                Dim tooltipNeeded As Boolean = False
                Dim tooltip As String = ""
                ' The three left-hand thumbnail fields are joined one per line, skipping empty
                ' codes and ratings. The tooltip shows if any one of them is wider than the space.
                For i As Integer = 0 To 2
                    Dim code = Settings.ThumbListFieldsLeft(i)
                    If code = 0 OrElse Fields.GetDataType(code) = DataType.Rating Then Continue For
                    Dim fieldFont = Settings.ThumbListFontLeft(i)
                    If tooltip.Length > 0 Then
                        tooltip += Environment.NewLine
                    End If
                    tooltip += file(code)
                    textSize = TextRendering.MeasureText(file(code), If(fieldFont, Fonts.Default))
                    If textSize.Width > maxWidth Then tooltipNeeded = True
                Next
                If tooltipNeeded Then
                    ShowToolTip(tooltip, Nothing)
                End If
            Else
                Dim tooltip = hitInfo.SubItem.Text
                ' A Genre cell with several genres always shows them one per line, whether or not
                ' the text fits.
                If Settings.Fields(hitInfo.ColumnIndex).Code = TagCode.Genre Then
                    Dim genres = backingFileList(hitInfo.ItemIndex).File.GetTagValues(TagCode.Genre)
                    If genres.Length > 1 Then
                        tooltip = ""
                        For i = 0 To genres.Length - 1
                            tooltip += genres(i) + Environment.NewLine
                        Next
                        ShowToolTip(tooltip, Nothing)
                        Return
                    End If
                End If
                Dim textSize = TextRendering.MeasureText(tooltip, Font)
                ' Otherwise the cell text shows only when its measured width plus padding exceeds
                ' the cell width.
                If textSize.Width + TextRendering.TextPadding > hitInfo.SubItem.Bounds.Width Then
                    ShowToolTip(tooltip, Nothing)
                End If
            End If
        End Sub
    End Class
End Class
