' Mouse handling for the media list grid: hover tracking over album-artwork text fields, the
' hidden-files link, and the in-place rating and love/ban cells, plus click dispatch for ticks,
' links, filters, ratings, group selection and consolidated-album expansion. OnMouseMove works out
' which picture field, rating cell or love cell lies under the pointer and stores it in shared
' fields (mouseOverPicture*, mouseOverHiddenFilesBounds, snappedTrack*). PreProcessMouseDown reads
' that stored state, so a click acts on whatever the last mouse move recorded. OnMouseLeave resets
' the same fields, and the two selection paths fill both SelectedIndices and
' hiddenSelectedIndices, which ClearSelectedIndices empties together.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Net

Partial Friend Class MediaListView
    Inherits ListView
    Implements IMediaFileGrid

    Protected Partial Class MediaListViewGrid
        Inherits ListView.VirtualListViewGrid

        ''' <summary>
        ''' Hover logic runs in three stages. The album layouts hit-test the picture text fields and
        ''' the hidden-files link. The track detail layout shows a hand cursor over a SoundCloud
        ''' alert icon. Every layout then refreshes the snapped rating or love highlight on a
        ''' focused, selected row.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            Try
                MyBase.OnMouseMove(e)
                Dim hitInfo As ListViewHitInfo = Me.GetHitInformation(e.Location)
                ' Hover results for picture fields are gathered into the new* locals and only
                ' committed to the shared fields at the end, once they differ from the stored
                ' ones.
                If Me.Settings.ListType = MediaListType.LargeAlbumAndTracks OrElse Me.Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                    Dim bounds As Rectangle = Rectangle.Empty
                    Dim newTopRowIndex As Int32 = -1
                    Dim newFieldIndex As Int32 = -1
                    Dim newFieldCode As TagCode = TagCode.None
                    Dim newFieldText As String = Nothing
                    Dim font As Font = Nothing
                    Dim mouseOverTextAlign As ContentAlignment
                    If hitInfo.ItemIndex <> -1 AndAlso Me.backingRowList IsNot Nothing Then
                        ' PictureTopRowIndex is the first row of the group that owns the artwork;
                        ' -1 means the hovered row has no picture, so no field can be hit.
                        newTopRowIndex = Me.backingRowList(hitInfo.ItemIndex).PictureTopRowIndex
                        If newTopRowIndex <> -1 Then
                            Dim file As MediaFile = Me.backingFileList(newTopRowIndex).File
                            ' top starts at the artwork row's top edge and is advanced one field
                            ' line at a time, mirroring the vertical order in which the picture
                            ' fields are laid out.
                            Dim top As Int32 = Me.ItemBounds(newTopRowIndex).Top
                            If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                                top += Display.DpiScaledPx(2)
                            Else
                                If Not Me.showGroupingHeader Then
                                    top += Display.DpiScaledPx(2)
                                End If
                                ' When the text sits under the artwork, the first field starts
                                ' below the picture plus a 6 px gap (DPI scaled).
                                If Not Me.Settings.AlbumAndTracksLayout.TextOnRight Then top += Me.GetPictureArtworkBounds(newTopRowIndex).Height + Display.DpiScaledPx(6)
                            End If
                            ' Fields are only hit-tested in the column that holds the text: column
                            ' 0 when text is below the artwork, column 1 when it is on the right,
                            ' or anywhere in the small layout.
                            If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks OrElse ((hitInfo.ColumnIndex = 0 AndAlso Not Me.Settings.AlbumAndTracksLayout.TextOnRight) OrElse (hitInfo.ColumnIndex = 1 AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight)) Then
                                ' Up to seven picture field slots (0 to 6) are checked; slots
                                ' whose code is TagCode.None are skipped without using any
                                ' vertical space.
                                For fieldIndex As Int32 = 0 To 6
                                    Dim mouseOverPictureFieldCode As TagCode = Me.GetPictureFieldCode(fieldIndex)
                                    If mouseOverPictureFieldCode <> TagCode.None Then
                                        If Fields.GetDataType(mouseOverPictureFieldCode) = DataType.Rating Then
                                            'rating fields
                                            Dim ratingBounds As Rectangle
                                            If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                                                ' Rating stars are left-aligned just past the
                                                ' artwork column when text is beside the picture,
                                                ' and centred in the artwork column otherwise.
                                                ratingBounds.Location = New Point(Me.artworkColumnWidth + Display.DpiScaledPx(7), top)
                                            ElseIf Me.Settings.AlbumAndTracksLayout.TextOnRight Then
                                                ratingBounds.Location = New Point(Me.artworkColumnWidth + Display.DpiScaledPx(3), top)
                                            Else
                                                ' Centring example at 100% scaling: artwork column
                                                ' 200 and star width 80 give X = 4 + (200 - 8 - 80)
                                                ' \ 2 = 60.
                                                ratingBounds.Location = New Point(Display.DpiScaledPx(4) + (Me.artworkColumnWidth - Display.DpiScaledPx(8) - StarRating.FixedSize.Width) \ 2, top)
                                            End If
                                            ' The star strip gets 2 px of extra height so its hit
                                            ' box matches the line it occupies.
                                            ratingBounds.Size = New Size(StarRating.FixedSize.Width, StarRating.FixedSize.Height + Display.DpiScaledPx(2))
                                            ' The hit test is 3 px wider and 1 px taller on each
                                            ' side than the drawn stars; PreProcessMouseDown
                                            ' inflates mouseOverPictureTextRect by the same
                                            ' amounts, so the two must stay matched.
                                            If Rectangle.Inflate(ratingBounds, Display.DpiScaledPx(3), Display.DpiScaledPx(1)).Contains(e.Location) Then
                                                'update link info
                                                newFieldCode = mouseOverPictureFieldCode
                                                newFieldIndex = fieldIndex
                                                bounds = ratingBounds
                                                ' Exit For keeps the first matching field; later
                                                ' slots are never tested once one is hit.
                                                Exit For
                                            Else
                                                'move on to next location
                                                top += Me.ItemHeight
                                            End If
                                        Else
                                            'textual fields
                                            Dim fieldValue As String = file(mouseOverPictureFieldCode)
                                            ' Empty values take no line and are skipped, except
                                            ' Album and AlbumArtist, which always reserve their
                                            ' line so the layout below them does not shift.
                                            If fieldValue.Length > 0 OrElse mouseOverPictureFieldCode = TagCode.Album OrElse mouseOverPictureFieldCode = TagCode.AlbumArtist Then
                                                font = Me.GetPictureFieldFont(fieldIndex)
                                                ' A slot without its own font falls back to the grid
                                                ' font; the later underline redraw only happens when
                                                ' this ends up as Fonts.Default.
                                                If font Is Nothing Then font = Me.Font
                                                Dim fontHeight As Int32 = Display.GetFontHeight(font)
                                                Dim textLineHeight As Int32
                                                If Not Me.Settings.AlbumAndTracksLayout.TextOnRight Then
                                                    textLineHeight = fontHeight + Display.DpiScaledPx(1)
                                                Else
                                                    ' Beside the artwork each field takes at least one
                                                    ' item row; a larger font adds its excess over the
                                                    ' default font. Example: ItemHeight 20 and
                                                    ' fontHeight 16 give 20; fontHeight 24 with
                                                    ' DefaultFontHeight 15 gives 24 + 20 - 15 = 29.
                                                    textLineHeight = If(fontHeight <= Me.ItemHeight, Me.ItemHeight, fontHeight + Me.ItemHeight - Display.DefaultFontHeight)
                                                End If
                                                ' Only non-empty values can be links, and only in
                                                ' the large album layout.
                                                If fieldValue.Length > 0 AndAlso Me.Settings.ListType <> MediaListType.SmallAlbumAndTracks Then
                                                    Dim ratingBounds As Rectangle
                                                    If Me.Settings.ListType = MediaListType.SmallAlbumAndTracks OrElse Not Me.Settings.AlbumAndTracksLayout.TextOnRight Then
                                                        mouseOverTextAlign = ContentAlignment.MiddleCenter
                                                        ratingBounds = New Rectangle(Display.DpiScaledPx(4), top, Me.artworkColumnWidth - Display.DpiScaledPx(8), fontHeight)
                                                    Else
                                                        mouseOverTextAlign = ContentAlignment.MiddleLeft
                                                        ' The text-on-right box spans column 1 minus room
                                                        ' for an icon and 9 px of padding.
                                                        ratingBounds = New Rectangle(Me.artworkColumnWidth + Display.DpiScaledPx(3), top, Me.parent.Columns(1).Width - Display.IconSize - Display.DpiScaledPx(9), textLineHeight)
                                                    End If
                                                    ' The first test uses the full line box; the box is
                                                    ' then narrowed to the measured text width so blank
                                                    ' space beside short text does not count as the
                                                    ' link.
                                                    If ratingBounds.Contains(e.Location) Then
                                                        Dim mouseOverTextWidth As Int32 = TextRendering.MeasureText(fieldValue, font).Width - TextRendering.TextPadding
                                                        If mouseOverTextWidth < ratingBounds.Width Then
                                                            ' Centred text narrows from both sides. Example: box
                                                            ' width 200 and text width 120 move X right by (200
                                                            ' - 120) \ 2 = 40.
                                                            If Not Me.Settings.AlbumAndTracksLayout.TextOnRight Then ratingBounds.X = ratingBounds.X + (ratingBounds.Width - mouseOverTextWidth) \ 2
                                                            ratingBounds.Width = mouseOverTextWidth
                                                        End If
                                                        If ratingBounds.Contains(e.Location) Then
                                                            'update link info
                                                            newFieldText = fieldValue
                                                            newFieldCode = mouseOverPictureFieldCode
                                                            newFieldIndex = fieldIndex
                                                            bounds = ratingBounds
                                                            Exit For
                                                        End If
                                                    End If
                                                End If
                                                'move on to next location
                                                top += textLineHeight
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' Hidden-files link hover is tracked separately from picture fields and
                        ' only while album files are compressed.
                        If Me.compressAlbumFiles Then
                            Dim hiddenFilesBounds As Rectangle
                            Dim hiddenFilesText As String = Nothing
                            If Me.TryGetHiddenFilesLinkInformation(hitInfo.ItemIndex, hiddenFilesBounds, hiddenFilesText) AndAlso hiddenFilesBounds.Contains(e.Location) Then
                                ' Repaint only when the link under the pointer changes: the old
                                ' area is invalidated, then the new one, so the underline moves
                                ' without flicker.
                                If hiddenFilesBounds <> Me.mouseOverHiddenFilesBounds Then
                                    If Not Me.mouseOverHiddenFilesBounds.IsEmpty Then Me.Invalidate(Me.mouseOverHiddenFilesBounds)
                                    ' The cursor is only switched when it is in its default state,
                                    ' so a cursor set by other code is left alone.
                                    If Me.Cursor = Cursors.Default Then Me.Cursor = Cursors.Hand
                                    Me.mouseOverHiddenFilesBounds = hiddenFilesBounds
                                    Me.Invalidate(Me.mouseOverHiddenFilesBounds)
                                End If
                            Else
                                If Not Me.mouseOverHiddenFilesBounds.IsEmpty Then
                                    If Me.Cursor = Cursors.Hand Then Me.Cursor = Cursors.Default
                                    Me.Invalidate(Me.mouseOverHiddenFilesBounds)
                                    Me.mouseOverHiddenFilesBounds = Rectangle.Empty
                                End If
                            End If
                        End If
                    End If
                    ' Changing either the picture row or the field slot counts as a new hover
                    ' target; moving within the same field does nothing more.
                    If newTopRowIndex <> Me.mouseOverPictureTopRowIndex OrElse newFieldIndex <> Me.mouseOverPictureFieldIndex Then
                        ' The previous link area is invalidated first so its underline is removed
                        ' on the next paint.
                        If Not Me.mouseOverPictureTextRect.IsEmpty Then Me.Invalidate(Me.mouseOverPictureTextRect)
                        Me.mouseOverPictureFieldCode = newFieldCode
                        Me.mouseOverPictureTopRowIndex = newTopRowIndex
                        Me.mouseOverPictureFieldIndex = newFieldIndex
                        Me.mouseOverPictureTextRect = bounds
                        ' Rating targets and empty hits do not get a hand cursor; only text links
                        ' do.
                        If bounds.IsEmpty OrElse Fields.GetDataType(newFieldCode) = DataType.Rating Then
                            If Cursor = Cursors.Hand Then Cursor = Cursors.Default
                        Else
                            ' Text drawn in the default font is underlined at once with
                            ' Fonts.Underline straight onto the control, using the default row
                            ' colours and end ellipsis.
                            If font Is Fonts.Default Then
                                Using graphics As Graphics = Me.CreateGraphics
                                    TextRendering.DrawText(graphics, newFieldText, Fonts.Underline, Me.RowColors.Default.ForeColor, Me.RowColors.Default.BackColor, bounds, mouseOverTextAlign, TextPaddingStyle.None, Global.MusicBee.TextTrimStyle.EndEllipsis)
                                End Using
                            End If
                            If Me.Cursor = Cursors.Default Then Me.Cursor = Cursors.Hand
                        End If
                    End If
                ElseIf Me.Settings.ListType = MediaListType.TrackDetail AndAlso hitInfo.ItemIndex <> -1 AndAlso hitInfo.ColumnIndex = 0 AndAlso Me.backingFileList(hitInfo.ItemIndex).IsFileDisplayed AndAlso Me.backingFileList(hitInfo.ItemIndex).File.Alert = MediaFileAlert.SoundCloudIndicator Then
                    If Me.Cursor = Cursors.Default Then
                        Me.Cursor = Cursors.Hand
                    End If
                ElseIf Me.Cursor = Cursors.Hand Then
                    Me.Cursor = Cursors.Default
                End If
                ' Both flags start as "needs clearing" whenever a snapped area exists; a branch
                ' that refreshes an area sets its flag False, and any flag still True at the end
                ' clears that area.
                Dim ratingUpdated As Boolean = Not Me.snappedTrackRatingBounds.IsEmpty
                Dim loveUpdated As Boolean = Not Me.snappedTrackLoveBounds.IsEmpty
                ' In-place rating and love editing only apply on a selected, selectable row while
                ' the grid has focus.
                If hitInfo.ItemIndex <> -1 AndAlso Me.SelectedIndices(hitInfo.ItemIndex) AndAlso Me.IsRowSelectable(hitInfo.ItemIndex) AndAlso Me.Focused Then
                    Dim fieldCode As TagCode = Me.GetFieldCode(e.Location)
                    Select Case fieldCode
                        Case TagCode.Rating
                            Dim updateBounds As Rectangle = Me.snappedTrackRatingBounds
                            Me.snappedTrackRatingBounds = Me.GetFieldBounds(e.Location)
                            ' The old rating area is only invalidated when it is non-empty and
                            ' different from the new one.
                            If Me.snappedTrackRatingBounds <> updateBounds AndAlso Not updateBounds.IsEmpty Then Me.Invalidate(updateBounds)
                            Dim mediaFiles As List(Of MediaFile) = Me.SelectedFiles
                            If mediaFiles.Count > 0 Then
                                Dim fieldBounds As Rectangle = Me.GetFieldBounds(e.Location)
                                If Me.Settings.ListType <> MediaListType.Thumbnail Then
                                    ' Star placement is offset from the cell top: ratingsYOffset
                                    ' plus 1 px in list layouts, a fixed 3 px in thumbnails.
                                    Me.ratingsHandler.Top = fieldBounds.Y + 1 + Me.ratingsYOffset
                                Else
                                    Me.ratingsHandler.Top = fieldBounds.Y + Display.DpiScaledPx(3)
                                End If
                                Me.ratingsHandler.Colors = Me.GetRatingsColors(ControlElementState.Highlight)
                                ' The rating under the pointer is stored in snappedTrackRating;
                                ' PreProcessMouseDown saves this value on click.
                                Me.snappedTrackRating = Me.ratingsHandler.GetRatingAtPoint(e.Location, mediaFiles(0).Rating >= 0)
                                ' The highlight background and the star preview are drawn through
                                ' a buffer into the snapped bounds, shrunk by 1 px top and bottom,
                                ' without waiting for a full repaint.
                                Dim graphicHandler As Win32.BitmapGraphicHandler = Sub(g As Graphics)
                                                                                       Me.DrawBackground(g, Rectangle.Inflate(Me.snappedTrackRatingBounds, 0, -1), ControlElementState.Highlight, Not (Me.Settings.ListType = MediaListType.Thumbnail))
                                                                                       Me.ratingsHandler.DrawStars(g, -1, Me.snappedTrackRating, True)
                                                                                   End Sub
                                Using graphics As Graphics = Me.CreateGraphics
                                    Win32.drawingBuffer.Render(graphics, graphicHandler, Me.snappedTrackRatingBounds, Rectangle.Inflate(Me.snappedTrackRatingBounds, 0, -1))
                                End Using
                                ratingUpdated = False
                            End If
                        Case TagCode.RatingLoveBan
                            ' The love hint only appears while the first selected file has no
                            ' love/ban value; the cell is shrunk by 1 px at the top before it is
                            ' invalidated.
                            If Me.SelectedFiles(0)(TagCode.RatingLoveBan).Length = 0 Then
                                If (hitInfo.SubItem.Bounds <> Me.snappedTrackLoveBounds AndAlso Not Me.snappedTrackLoveBounds.IsEmpty) Then Me.Invalidate(Me.snappedTrackLoveBounds)
                                Me.snappedTrackLoveBounds = Me.GetFieldBounds(e.Location)
                                Me.snappedTrackLoveBounds.Y += 1
                                Me.snappedTrackLoveBounds.Height -= 1
                                Me.Invalidate(Me.snappedTrackLoveBounds)
                                ' The status bar hint tells the user how to ban; it is cleared to
                                ' an empty string when the love area is released below.
                                MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Main.msg.HtSHdtBst", "Hold the SHIFT key down and click to Ban the selected track")
                                loveUpdated = False
                            End If
                    End Select
                End If
                If ratingUpdated Then
                    Me.Invalidate(Me.snappedTrackRatingBounds)
                    Me.snappedTrackRatingBounds = Rectangle.Empty
                End If
                If loveUpdated Then
                    Me.Invalidate(Me.snappedTrackLoveBounds)
                    Me.snappedTrackLoveBounds = Rectangle.Empty
                    MusicBeeMain.StatusActivityText = ""
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Leaving the control resets each hover and snapped area, invalidating it first so no
        ''' highlight, underline or hand cursor remains.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)
            If Me.Cursor = Cursors.Hand Then Me.Cursor = Cursors.Default
            If Not Me.mouseOverHiddenFilesBounds.IsEmpty Then
                Me.Invalidate(Me.mouseOverHiddenFilesBounds)
                Me.mouseOverHiddenFilesBounds = Rectangle.Empty
            End If
            If Not Me.mouseOverPictureTextRect.IsEmpty Then
                Me.Invalidate(Me.mouseOverPictureTextRect)
                ' ResetMouseOverText is used here rather than clearing mouseOverPictureTextRect
                ' directly.
                Me.ResetMouseOverText()
            End If
            If Not Me.snappedTrackRatingBounds.IsEmpty Then
                Me.Invalidate(Me.snappedTrackRatingBounds)
                Me.snappedTrackRatingBounds = Rectangle.Empty
            End If
            If Not Me.snappedTrackLoveBounds.IsEmpty Then
                Me.Invalidate(Me.snappedTrackLoveBounds)
                Me.snappedTrackLoveBounds = Rectangle.Empty
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the click was acted on here and False otherwise. The first If chain
        ''' handles per-cell actions, and the layout-specific Select below handles album layouts and
        ''' the track detail layout. A click on a displayed file that reaches the final ElseIf still
        ''' falls through to the layout Select.
        ''' </summary>
        Protected Overrides Function PreProcessMouseDown(ByVal e As MouseEventArgs) As Boolean
            Dim hitInfo As ListViewHitInfo = Me.GetHitInformation(e.Location)
            Dim itemIndex As Int32 = hitInfo.ItemIndex
            Dim fieldCode As TagCode = Me.GetFieldCode(e.Location)

            If itemIndex = -1 Then
                Return False
            ElseIf fieldCode = TagCode.FileTickedFlag AndAlso Me.backingFileList(itemIndex).IsFileDisplayed Then
                ' Tick boxes only toggle on the left button; other buttons return False without
                ' changing the file.
                If Not e.Button = MouseButtons.Left Then Return False
                Dim updateFile As MediaFile = Me.backingFileList(itemIndex).File
                updateFile.IsTicked = Not updateFile.IsTicked
                ' The new tick state is written to the cached attributes and only the clicked cell
                ' is repainted.
                FileManager.UpdateCachedAttributes(updateFile, True)
                Me.Invalidate(Me.SubItemBounds(itemIndex, hitInfo.ColumnIndex))
                Return True
            ElseIf fieldCode = TagCode.StatusAlert AndAlso e.Button = MouseButtons.Left AndAlso Me.Settings.ContentLocation.Type = ContentType.TrackSearch Then
                WebClient.OpenLink(New Url(Me.backingFileList(itemIndex).File(TagCode.Origin)), False)
                Return True
            ElseIf e.Button = MouseButtons.Middle AndAlso hitInfo.ColumnIndex >= Me.parent.GetMinimumColumnIndex AndAlso Me.backingFileList(itemIndex).IsFileDisplayed Then
                Dim mediaFile As MediaFile = Me.backingFileList(itemIndex).File
                MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {fieldCode, mediaFile.FilterValue(fieldCode)}, Nothing)
                Return True
            ElseIf Me.backingFileList(itemIndex).IsFileDisplayed Then
                Dim mediaFile As MediaFile = Me.backingFileList(itemIndex).File
                Select Case fieldCode
                    Case TagCode.Rating
                        If Me.SelectedIndices(itemIndex) Then
                            ' OnMouseMove is called first so snappedTrackRating matches the click
                            ' point even if no move event arrived since the pointer last moved.
                            Me.OnMouseMove(e)  'snap the rating in case we are updating too fast
                            ' Stars are saved scaled by 20, and a negative rating saves as -1.
                            ' Example: 3.5 snapped stars save as 70.
                            FileManager.SaveRating(mediaFile, If(Me.snappedTrackRating < 0, -1, CInt(Me.snappedTrackRating * 20)))
                            MusicBeeApplication.OnNotifyFilesUpdated(New MediaFile() {mediaFile}, TagCode.Rating, False)
                        End If
                    Case TagCode.RatingLoveBan
                        If Me.SelectedIndices(itemIndex) Then
                            ' A banned file ("B"), or an unrated file clicked with SHIFT, toggles
                            ' ban; every other case toggles love.
                            If (mediaFile(TagCode.RatingLoveBan) = "B" OrElse (mediaFile(TagCode.RatingLoveBan).Length = 0 AndAlso ModifierKeys = Keys.Shift)) Then
                                MusicBeeApplication.Commands.Invoke(ApplicationCommand.RatingSelectedFilesToggleBan, Nothing, Nothing)
                            Else
                                MusicBeeApplication.Commands.Invoke(ApplicationCommand.RatingSelectedFilesToggleLove, Nothing, Nothing)
                            End If
                        End If
                    Case TagCode.ArtistTouring
                        If mediaFile.IsArtistTouring Then
                            Dim touringUrl As Url = ConcertsHelper.GetArtistWebsiteUrl(mediaFile(TagCode.Artist))
                            ' The concert link gets the configured location as a user_location
                            ' query parameter and is only opened when a URL was found.
                            If Not touringUrl.IsEmpty Then WebClient.OpenLink(touringUrl & "&user_location=" & Global.MusicBee.Settings.ServicesConfiguration.Concerts.Location, False)
                        End If
                End Select
            End If

            Select Case Me.Settings.ListType
                Case MediaListType.SmallAlbumAndTracks, MediaListType.LargeAlbumAndTracks
                    ' backingRowList is indexed here without a null check, so it is expected to
                    ' exist in the album layouts.
                    Dim rowInfo As RowInformation = Me.backingRowList(itemIndex)
                    If Me.compressAlbumFiles AndAlso Me.mouseOverHiddenFilesBounds.Contains(e.Location) Then
                        'toggle expand
                        If rowInfo.RowType = RowType.Header1 Then rowInfo = Me.backingRowList(itemIndex - 1)
                        Me.ToggleShowHiddenFiles(rowInfo.GroupId)
                        Return True
                    ElseIf hitInfo.ColumnIndex = 0 AndAlso Me.Settings.ListType = MediaListType.LargeAlbumAndTracks AndAlso rowInfo.RowType <> RowType.Header1 AndAlso rowInfo.RowType <> RowType.Header2 AndAlso rowInfo.PictureTopRowIndex <> -1 Then
                        Dim pictureBounds As Rectangle = Me.GetPictureArtworkBounds(rowInfo.PictureTopRowIndex)
                        ' The artwork bounds are shifted by the picture row's offset from the
                        ' scroll position. Example: picture row 10, AutoScrollPosition.Y 4 and
                        ' ItemHeight 20 add 120 px.
                        pictureBounds.Y += (rowInfo.PictureTopRowIndex - Me.AutoScrollPosition.Y) * Me.ItemHeight
                        If pictureBounds.Contains(e.Location) AndAlso (e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right) Then
                            Me.SelectFilesAssociatedToPicture(rowInfo)
                            Return True
                        End If
                    End If
                    ' A header click with no picture field under the pointer either filters
                    ' (middle button) or selects the group's files.
                    If rowInfo.IsHeader AndAlso Me.mouseOverPictureFieldCode = TagCode.None Then
                        If e.Button = MouseButtons.Middle Then
                            ' The filter uses the first album layout field; nothing happens when
                            ' that field is unset.
                            fieldCode = Me.Settings.AlbumAndTracksLayout.Field(0)
                            If (fieldCode <> Nothing) Then
                                If Me.backingRowList(itemIndex).RowType = RowType.Header1 Then
                                    ' The first file row is found by skipping a Header1 row plus
                                    ' one more, or one row for other headers, and then a SubHeader
                                    ' if there is one.
                                    itemIndex += 2
                                Else
                                    itemIndex += 1
                                End If
                                If Me.backingRowList(itemIndex).RowType = RowType.SubHeader Then itemIndex += 1
                                MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {fieldCode, Me.backingFileList(itemIndex).File.FilterValue(fieldCode)}, Nothing)
                            End If
                        Else
                            Dim pastHeader As Boolean
                            Dim groupTopRowIndex As Int32
                            ' Both cases take the group's top row; pastHeader decides the scope.
                            ' From a SubHeader, selection stops at any header or when the group
                            ' top changes. From a main header, it runs on across SubHeaders until
                            ' the next main header.
                            If rowInfo.RowType = RowType.SubHeader Then
                                pastHeader = True
                                groupTopRowIndex = rowInfo.GroupTopRowIndex
                            Else
                                pastHeader = False
                                groupTopRowIndex = rowInfo.GroupTopRowIndex
                            End If
                            ' Skip the clicked header and any headers that follow it to reach the
                            ' first file row.
                            Do While Me.backingRowList(itemIndex).IsHeader
                                itemIndex += 1
                            Loop
                            Dim newSelectedIndices As New List(Of Int32)()
                            Dim newHiddenSelectedIndices As New List(Of Int32)()
                            Dim groupIdBottom As Int32 = -1
                            Do While itemIndex < Me.backingRowList.Length
                                Dim itemRowInfo As RowInformation = Me.backingRowList(itemIndex)
                                If (itemRowInfo.IsHeader AndAlso (pastHeader OrElse itemRowInfo.RowType <> RowType.SubHeader)) OrElse (pastHeader AndAlso itemRowInfo.GroupTopRowIndex <> groupTopRowIndex) Then Exit Do
                                If Me.backingFileList(itemIndex).IsFileDisplayed Then
                                    ' Each time the group id changes, the group just passed is
                                    ' recorded in the hidden list if it has hidden files, so
                                    ' compressed tracks are selected too.
                                    If itemRowInfo.GroupId <> groupIdBottom Then
                                        If Me.compressAlbumFiles AndAlso Me.GetHiddenFilesCount(groupIdBottom) > 0 Then newHiddenSelectedIndices.Add(groupIdBottom)
                                        groupIdBottom = itemRowInfo.GroupId
                                    End If
                                    newSelectedIndices.Add(itemIndex)
                                End If
                                itemIndex += 1
                            Loop
                            ' The last group is not followed by a change of id inside the loop, so
                            ' it is checked here.
                            If Me.compressAlbumFiles AndAlso Me.GetHiddenFilesCount(groupIdBottom) > 0 Then newHiddenSelectedIndices.Add(groupIdBottom)
                            Me.ApplySelectedIndices(newSelectedIndices)
                            Me.hiddenSelectedIndices.AddRange(newHiddenSelectedIndices)
                            ' Listeners are notified once, after both the visible and the hidden
                            ' selections are set.
                            parent.OnGridSelectedIndexChanged(New SelectedIndexChangedEventArgs())
                        End If
                        Return True
                    ElseIf e.Button = MouseButtons.Middle AndAlso rowInfo.IsHeader Then
                        Dim exampleMediaFile As MediaFile = Me.backingFileList(If(rowInfo.RowType <> RowType.Header1, itemIndex + 1, itemIndex + 2)).File
                        MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {Me.Settings.AlbumAndTracksLayout.Field(0), exampleMediaFile.FilterValue(Me.Settings.AlbumAndTracksLayout.Field(0))}, Nothing)
                        Return False
                    ElseIf Me.mouseOverPictureFieldCode <> Nothing AndAlso Rectangle.Inflate(Me.mouseOverPictureTextRect, Display.DpiScaledPx(3), Display.DpiScaledPx(1)).Contains(e.Location) Then
                        ' Only the left and middle buttons act on a hovered picture field.
                        If e.Button <> MouseButtons.Left AndAlso e.Button <> MouseButtons.Middle Then Return False
                        If e.Button = MouseButtons.Left AndAlso Fields.GetDataType(Me.mouseOverPictureFieldCode) = DataType.Rating Then
                            ' A rating field clicked with the left button first selects all files
                            ' of the picture, then applies the clicked star value to each of them.
                            Me.SelectFilesAssociatedToPicture(Me.backingRowList(itemIndex))
                            Dim mediaFiles As List(Of MediaFile) = Me.SelectedFiles
                            If mediaFiles.Count > 0 Then
                                Dim updateLocation As Point = Me.mouseOverPictureTextRect.Location
                                ' The star origin is moved 1 px left before the click position is
                                ' turned into stars.
                                updateLocation.X -= Display.DpiScaledPx(1)
                                ' Stars are scaled by 20 and a negative result is saved as an
                                ' empty value. Example: 4 stars store "80".
                                Dim updateRating As Int32 = CInt(StarRating.GetRatingAtPoint(updateLocation, e.Location, mediaFiles(0)(Me.mouseOverPictureFieldCode).Length > 0) * 20)
                                Dim saveFiles As FileSaveInformation() = New FileSaveInformation(mediaFiles.Count - 1) {}
                                ' All files share one undo batch id, so the change can be undone
                                ' as a single step.
                                Dim batchId As Int32 = TagUndoManager.GetNextBatchId("Set Rating")
                                For i As Int32 = 0 To mediaFiles.Count - 1
                                    ' Each file is cloned and the clone receives the new value;
                                    ' FileManager.SaveFiles then saves all the clones together.
                                    Dim newFile As MediaFile = mediaFiles(i).Clone()
                                    saveFiles(i) = New FileSaveInformation(newFile, batchId, True)
                                    newFile(Me.mouseOverPictureFieldCode) = If(updateRating < 0, "", updateRating.ToString)
                                Next
                                FileManager.SaveFiles(saveFiles, True)
                                MusicBeeApplication.OnNotifyFilesUpdated(mediaFiles, Me.mouseOverPictureFieldCode, False)
                            End If
                            Return True
                        End If
                        ' Any other hovered field, or a middle click on a rating, filters on the
                        ' field's value taken from the picture's top file.
                        Dim exampleMediaFile As MediaFile = Me.backingFileList(rowInfo.PictureTopRowIndex).File
                        MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {Me.mouseOverPictureFieldCode, exampleMediaFile.FilterValue(Me.mouseOverPictureFieldCode)}, Nothing)
                        Return True

                    ElseIf Me.Settings.ListType = MediaListType.SmallAlbumAndTracks Then
                        Return False
                    ElseIf hitInfo.ColumnIndex = 1 AndAlso Me.Settings.AlbumAndTracksLayout.TextOnRight Then
                        ' In the text-on-right layout, a click in column 1 clears the selection,
                        ' unless a minimum track count for artwork is set, grouping headers are
                        ' shown and this row has no picture.
                        If Me.Settings.AlbumAndTracksLayout.MinTracksShowArtwork > 0 AndAlso Me.showGroupingHeader AndAlso rowInfo.ExcludePicture Then
                            Return False
                        Else
                            Me.ClearSelectedIndices()
                            MyBase.Invalidate()
                            Return True
                        End If
                    End If
                Case MediaListType.TrackDetail
                    ' A click within the icon width of a consolidated album toggles its expansion
                    ' instead of selecting.
                    If Me.Settings.ConsolidateAlbums AndAlso e.X < Display.IconSize Then
                        'special case, expand/collapse consolidated album tracks

                        Dim files As AlbumFiles = Me.consolidatedAlbums(itemIndex)
                        ' Rows with no album file set are left alone and the click goes on to
                        ' normal processing.
                        If files.Files Is Nothing Then Return False
                        ' The stored entry gets the flipped flag, while the local files still
                        ' holds the old state, which picks the branch below.
                        Me.consolidatedAlbums(itemIndex) = New AlbumFiles(files.Files, Not files.Expanded)

                        Dim filesLast As Int32 = files.Files.Count - 1
                        ' A one-file album only flips the flag; no rows are added or removed.
                        If filesLast <> 0 Then
                            If files.Expanded Then
                                'collapse expanded tracks
                                Me.consolidatedAlbums.RemoveRange(itemIndex + 1, filesLast)
                                For i As Int32 = itemIndex + 1 + filesLast To Me.backingFileList.Length - 1
                                    Dim movedEntry As IndexedMediaFile = Me.backingFileList(i)
                                    Me.backingFileList(i - filesLast) = New IndexedMediaFile(If(movedEntry.SourceIndex = -1, -1, i), movedEntry.File)
                                Next
                                Array.Resize(Me.backingFileList, Me.backingFileList.Length - filesLast)
                                Me.RemoveItems(filesLast)
                                ' After the rows change, the playing index, the scroll bar and the
                                ' paint are all refreshed.
                                Me.SetPlayingListIndex(Player.CurrentMedia)
                                Me.parent.RefitVericalScrollBar()
                                MyBase.Invalidate()
                            Else
                                'expand collapsed tracks
                                Dim addRows As New List(Of AlbumFiles)()
                                For i As Int32 = 1 To filesLast
                                    addRows.Add(Nothing)
                                Next
                                Me.consolidatedAlbums.InsertRange(itemIndex + 1, addRows)

                                'pad backing file list for subsequent inserts
                                Array.Resize(Me.backingFileList, Me.backingFileList.Length + filesLast)
                                ' Entries are moved from the end backwards so none is overwritten
                                ' before it has been copied.
                                For i As Int32 = Me.backingFileList.Length - 1 To itemIndex + 1 + filesLast Step -1
                                    Dim movedEntry As IndexedMediaFile = Me.backingFileList(i - filesLast)
                                    Me.backingFileList(i) = New IndexedMediaFile(If(movedEntry.SourceIndex = -1, -1, i), movedEntry.File)
                                Next
                                For i As Int32 = 1 To filesLast
                                    ' Files 1 to filesLast fill the opened gap; file 0 stays on
                                    ' the album row itself.
                                    Me.backingFileList(itemIndex + i) = New IndexedMediaFile(itemIndex + i, files.Files(i))
                                Next

                                Me.AddItems(filesLast)
                                Dim itemsPerPageTruncated As Int32 = Me.ItemsPerPageTruncated
                                ' Scrolls so the selected row plus the new rows stay visible.
                                ' Example: SelectedIndex 20, TopIndex 10, filesLast 5 and 15 rows
                                ' per page give 15 >= 15, so TopIndex becomes 20 + 5 + 1 - 15 =
                                ' 11.
                                If (Me.SelectedIndex - Me.TopIndex + filesLast >= itemsPerPageTruncated) Then Me.TopIndex = (Me.SelectedIndex + filesLast + 1 - itemsPerPageTruncated)
                                Me.SetPlayingListIndex(Player.CurrentMedia)
                                Me.parent.RefitVericalScrollBar()
                                MyBase.Invalidate()
                            End If
                        End If
                        Return True
                    ElseIf hitInfo.ColumnIndex = 0 AndAlso Me.backingFileList(hitInfo.ItemIndex).IsFileDisplayed AndAlso Me.backingFileList(hitInfo.ItemIndex).File.Alert = MediaFileAlert.SoundCloudIndicator Then
                        WebClient.OpenLink(New Url(Me.backingFileList(hitInfo.ItemIndex).File(TagCode.Origin)), False)
                        Return True
                    ElseIf Me.Settings.GroupingField = Nothing Then
                        ' Without grouping there are no header rows, so normal click handling
                        ' applies; selectable rows also take the normal path.
                        Return False
                    ElseIf Me.IsRowSelectable(itemIndex) Then
                        Return False
                    ElseIf e.Button = MouseButtons.Middle Then
                        ' A middle click on a group header filters on the grouping field using the
                        ' first file below the header.
                        MusicBeeApplication.Commands.Invoke(ApplicationCommand.GeneralSetFilter, New Object() {Me.Settings.GroupingField, Me.backingFileList(itemIndex + 1).File.FilterValue(Me.Settings.GroupingField)}, Nothing)
                        Return True
                    Else
                        ' header clicked - select items in group
                        Dim newSelectedIndices As New List(Of Int32)()
                        ' Selects the displayed rows after the header and stops at the first row
                        ' without a displayed file or at the end of the list.
                        itemIndex += 1
                        Do While itemIndex < Me.backingFileList.Length
                            If Not Me.backingFileList(itemIndex).IsFileDisplayed Then Exit Do
                            newSelectedIndices.Add(itemIndex)
                            itemIndex += 1
                        Loop
                        Me.ApplySelectedIndices(newSelectedIndices)
                        Me.parent.OnGridSelectedIndexChanged(New SelectedIndexChangedEventArgs())
                        Return True
                    End If
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Hidden selections are cleared together with the visible ones so that no compressed group
        ''' stays selected.
        ''' </summary>
        Protected Overrides Sub ClearSelectedIndices()
            Me.SelectedIndices.Clear()
            Me.hiddenSelectedIndices.Clear()
        End Sub

    End Class

End Class
