''' <summary>
''' Builds three WinForms menus: a "List" submenu of playlist commands, a rating submenu, and a
''' context menu of tag fields. Most items are created once in the constructors and bound to an
''' ApplicationCommand. RatingMenuItem draws ten star images once for the whole type. Its SetMenu
''' then checks the items that match the love, ban and rating state of the given files. SetMenu
''' finds items by position, so it depends on the exact order the constructor adds them.
''' SelectedTagsContextMenu likewise hides or disables items by index, so reordering either item
''' list changes which entries those lines affect.
''' </summary>
Friend NotInheritable Class ListMenuItem
    Inherits Controls.CustomToolStripMenuItem
    ''' <summary>
    ''' The undo entry is not a command item; its dropdown is handled by the DropDownOpening handler
    ''' attached in the constructor.
    ''' </summary>
    Public ReadOnly UndoPlaylistMenuItem As New Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.UnCh", "Undo Changes"))
    Public ReadOnly UndoRedoToolSeparator As New System.Windows.Forms.ToolStripSeparator()
    Public ReadOnly ClearMenuItem As Controls.CustomToolStripMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ClLi", "Clear List"), ApplicationCommand.PlaylistClear)
    ''' <summary>
    ''' Starts hidden in the constructor; being public, a caller can make it visible where clearing
    ''' before the selection applies.
    ''' </summary>
    Public ReadOnly ClearBeforeMenuItem As Controls.CustomToolStripMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.CLBS", "Clear List Before Selected"), ApplicationCommand.NowPlayingListClearBefore)
    Public ReadOnly CropMenuItem As Controls.CustomToolStripMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.CropSel", "Crop to Selected Files"), ApplicationCommand.EditCropSelectedFiles)
    Public ReadOnly RemoveDuplicatesMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ToRemDup", "Remove Duplicates"), ApplicationCommand.ToolsRemoveDuplicates)
    Public ReadOnly RemoveDeadLinksMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.RemDeaLin", "Remove Dead Links"), ApplicationCommand.ToolsRemoveDeadLinks)
    Public ReadOnly ShuffleMenuItem As Controls.CustomToolStripMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ShLi", "Shuffle List"), ApplicationCommand.PlaylistShuffle)
    Public ReadOnly RestoreOrderMenuItem As Controls.CustomToolStripMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.ReNaOr", "Restore Natural Order"), ApplicationCommand.PlaylistRestoreOrder)
    Public ReadOnly UpdateOrderMenuItem As Controls.CustomToolStripMenuItem = New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.UpPlOr", "Update Play Order"), ApplicationCommand.PlaylistUpdateOrder)
    Public Sub New()
        MyBase.New(Localisation.GetTranslation("Main.menu.List", "List"))
        ' The handler runs each time the undo submenu is about to open, not once at construction.
        AddHandler UndoPlaylistMenuItem.DropDownOpening, AddressOf Media.PlaylistHelper.SetNowPlayingUndoList
        ClearBeforeMenuItem.Visible = False
        ' The three unnamed separators split the items into undo, cleanup, clearing and ordering
        ' groups.
        DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {UndoPlaylistMenuItem, UndoRedoToolSeparator, RemoveDuplicatesMenuItem, RemoveDeadLinksMenuItem, New System.Windows.Forms.ToolStripSeparator(), ClearMenuItem, ClearBeforeMenuItem, CropMenuItem, New System.Windows.Forms.ToolStripSeparator(), ShuffleMenuItem, RestoreOrderMenuItem, UpdateOrderMenuItem})
    End Sub
End Class

''' <summary>
''' Rating submenu that applies ratings either to the selected files or to the now playing track,
''' for the Rating or RatingAlbum field.
''' </summary>
Friend NotInheritable Class RatingMenuItem
    Inherits Controls.CustomToolStripMenuItem
    ''' <summary>
    ''' Index i holds an image of (i + 1) / 2 stars, from 0.5 to 5 in half steps; shared by all
    ''' instances and drawn once.
    ''' </summary>
    Private Shared ReadOnly stars(9) As Drawing.Bitmap
    Shared Sub New()
        For i = 0 To 9
            ' i = 0 gives starCount = 0.5 and i = 9 gives starCount = 5.
            Dim starCount = (i + 1) / 2
            Dim bmp As Bitmap = New Bitmap(Display.DpiScaledPx(94), Display.IconSize, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                Dim x As Integer = 0
                ' Example: i = 6 gives starCount 3.5, so three full stars are drawn at x = 0, 19
                ' and 38 scaled pixels, leaving x at 57 for the half star.
                For n As Integer = 1 To CInt(Math.Truncate(starCount))
                    g.DrawImage(ImageGallery.Star16, New Rectangle(x, 0, Display.IconSize, Display.IconSize))
                    x += Display.DpiScaledPx(19)
                Next
                ' A fractional starCount adds one more star, clipped to its left half.
                If (starCount > Math.Truncate(starCount)) Then
                    ' Draws the image at its own size but keeps only the left half of the icon
                    ' width, giving a half star.
                    g.DrawImageUnscaledAndClipped(ImageGallery.Star16, New Rectangle(x, 0, (Display.IconSize \ 2), Display.IconSize))
                End If
            End Using
            ' Recolours the stars to the current theme's menu text colour; the shared constructor
            ' runs once, so the colours come from the theme active when the type is first used.
            stars(i) = ImagingHelper.RemapColors(bmp, Settings.CurrentTheme.Colors.ToolStrip.MenuItemText, True)
        Next
    End Sub

    ''' <summary>
    ''' rateSelectedFiles picks which command set the items run. field decides which tag the star
    ''' items target and which tag SetMenu later reads.
    ''' </summary>
    Public Sub New(ByVal rateSelectedFiles As Boolean, Optional ByVal field As Media.TagCode = Media.TagCode.Rating)
        Dim commands() As ApplicationCommand
        Dim commandLove, commandBan As ApplicationCommand

        If rateSelectedFiles Then
            ' Order is fixed: index 0 is no stars, 1 to 10 are 0.5 to 5 stars, 11 is not rated.
            ' The loop below relies on commands(i + 1) matching stars(i).
            commands = New ApplicationCommand() {ApplicationCommand.RatingSelectedFiles0, ApplicationCommand.RatingSelectedFiles05, ApplicationCommand.RatingSelectedFiles1, ApplicationCommand.RatingSelectedFiles15, ApplicationCommand.RatingSelectedFiles2, ApplicationCommand.RatingSelectedFiles25, ApplicationCommand.RatingSelectedFiles3, ApplicationCommand.RatingSelectedFiles35, ApplicationCommand.RatingSelectedFiles4, ApplicationCommand.RatingSelectedFiles45, ApplicationCommand.RatingSelectedFiles5, ApplicationCommand.RatingSelectedFilesNone}
            commandLove = ApplicationCommand.RatingSelectedFilesToggleLove
            commandBan = ApplicationCommand.RatingSelectedFilesToggleBan
        Else
            commands = New ApplicationCommand() {ApplicationCommand.RatingNowPlaying0, ApplicationCommand.RatingNowPlaying05, ApplicationCommand.RatingNowPlaying1, ApplicationCommand.RatingNowPlaying15, ApplicationCommand.RatingNowPlaying2, ApplicationCommand.RatingNowPlaying25, ApplicationCommand.RatingNowPlaying3, ApplicationCommand.RatingNowPlaying35, ApplicationCommand.RatingNowPlaying4, ApplicationCommand.RatingNowPlaying45, ApplicationCommand.RatingNowPlaying5, ApplicationCommand.RatingNowPlayingNone}
            commandLove = ApplicationCommand.RatingNowPlayingToggleLove
            commandBan = ApplicationCommand.RatingNowPlayingToggleBan
        End If

        ' An album rating changes only the caption here and disables love and ban further down.
        If field = Media.TagCode.RatingAlbum Then
            Text = Localisation.GetTranslation("Main.menu.RaAl", "Rating Album")
        Else
            Text = Localisation.GetTranslation("Main.menu.Rating", "Rating")
        End If

        Dim itemSize = Display.GetDpiScaledSize(228, 20)

        Dim loveMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Love", "Love"), commandLove, False, Nothing) With {.AutoSize = False, .Size = itemSize}
        Dim banMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Ban", "Ban"), commandBan, False, Nothing) With {.AutoSize = False, .Size = itemSize}

        If field = Media.TagCode.RatingAlbum Then
            loveMenuItem.Enabled = False
            banMenuItem.Enabled = False
        End If

        ' SetMenu reads the field back by casting the Tag of dropdown item 3, which is this item,
        ' so it must keep that position.
        Dim nostarMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.Nost", "No stars"), commands(0), False, field) With {.AutoSize = False, .Image = ImageGallery.ZeroRating, .Size = loveMenuItem.Size}
        Dim starMenuItems(9) As Controls.CustomToolStripMenuItem
        For i = 0 To 9
            ' Example: i = 0 gives key "Main.menu.0.st" with fallback "0.5 stars"; i = 1 gives
            ' "Main.menu.1st" with fallback "1 stars".
            Dim translationKey = "Main.menu." & CStr((i + 1) \ 2) & If(i Mod 2 = 1, "st", ".st")
            Dim starMenuItem As New ToolStripCommandItem(Localisation.GetTranslation(translationKey, ((i + 1) / 2).ToString(If(i Mod 2 = 1, "0", "0.0")) & " stars"), commands(i + 1), False, field) With {.AutoSize = False, .Image = stars(i), .ImageScaling = ToolStripItemImageScaling.None, .Size = itemSize}
            ' Odd i are whole stars. Half-star items are hidden when half ratings are disabled,
            ' but they are still added so every index stays fixed.
            starMenuItem.Visible = ((i Mod 2 = 1) OrElse (Not Settings.TaggingSettings.MetaData.DisableHalfRatings))
            starMenuItems(i) = starMenuItem
        Next
        Dim norateMenuItem As New ToolStripCommandItem(Localisation.GetTranslation("Main.menu.NoRa", "Not Rated"), commands(11), False, field) With {.AutoSize = False, .Size = itemSize}

        ' Resulting indexes used by SetMenu: 0 love, 1 ban, 2 separator, 3 no stars, 4 to 13 the
        ' star items, 14 not rated.
        DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {loveMenuItem, banMenuItem, New System.Windows.Forms.ToolStripSeparator(), nostarMenuItem})
        DropDownItems.AddRange(starMenuItems)
        DropDownItems.Add(norateMenuItem)
    End Sub

    Public Sub SetMenu(ByVal file As Media.MediaFile)
        Me.SetMenu(New Media.MediaFile() {file})
    End Sub

    ''' <summary>
    ''' An empty list returns at once and leaves every check mark as it was.
    ''' </summary>
    Public Sub SetMenu(ByVal files As IList(Of Media.MediaFile))
        If files.Count <= 0 Then Return
        Dim menuItems = DropDownItems
        ' Recovers the field chosen at construction from the no-stars item.
        Dim field = CType(CType(menuItems(3), Controls.CustomToolStripMenuItem).Tag, Media.TagCode)
        Dim rating As Integer
        If field = Media.TagCode.Rating Then
            rating = files(0).Rating
        Else
            ' For fields other than Rating, the tag text is parsed; text that doesn't parse
            ' becomes -1, which ends up checking Not Rated.
            If Not Integer.TryParse(files(0)(field), rating) Then rating = -1
        End If
        ' Love or Ban is checked only when every file carries that marker ("L" or "B").
        Dim allLoved = True
        Dim allBanned = True
        For Each file In files
            If (file(Media.TagCode.RatingLoveBan) <> "L") Then allLoved = False
            If (file(Media.TagCode.RatingLoveBan) <> "B") Then allBanned = False

            Dim fileRating As Integer
            If field = Media.TagCode.Rating Then
                fileRating = file.Rating
            Else
                If Not Integer.TryParse(file(field), fileRating) Then fileRating = -1
            End If
            ' Integer.MinValue marks a mixed selection: any file whose rating differs from the
            ' first file's rating sets it.
            If fileRating <> rating Then rating = Integer.MinValue
        Next
        CType(menuItems(0), Controls.CustomToolStripMenuItem).Checked = allLoved
        CType(menuItems(1), Controls.CustomToolStripMenuItem).Checked = allBanned
        ' Clears all rating checks from the no-stars item on, including hidden half-star items,
        ' before one is set again below.
        For i = 3 To menuItems.Count - 1
            CType(menuItems(i), Controls.CustomToolStripMenuItem).Checked = False
        Next
        Select Case rating
            Case 0 To 100
                ' With half ratings off, the value is rounded down to a multiple of 20; for
                ' example 70 \ 20 = 3, then 3 * 20 = 60.
                If Settings.TaggingSettings.MetaData.DisableHalfRatings Then
                    rating \= 20
                    rating *= 20
                End If
                ' Item index is 3 + rating \ 10: 0 selects no stars, 60 selects index 9 (3 stars),
                ' 100 selects index 13 (5 stars), and 75 rounds down to index 10 (3.5 stars).
                CType(menuItems(3 + (rating \ 10)), Controls.CustomToolStripMenuItem).Checked = True
            ' A mixed selection leaves every rating item unchecked.
            Case Integer.MinValue
            Case Else
                ' Ratings outside 0 to 100, such as the -1 from a failed parse, check the last
                ' item, Not Rated.
                CType(menuItems(menuItems.Count - 1), Controls.CustomToolStripMenuItem).Checked = True
        End Select
    End Sub

End Class

''' <summary>
''' Context menu of tag fields. Each item hands its TagCode and the shared click handler to the item
''' constructor.
''' </summary>
Friend NotInheritable Class SelectedTagsContextMenu
    Inherits Controls.CustomContextMenuStrip
    Public Sub New(ByVal includeDuplicateHandlingItems As Boolean, ByVal clickHandler As EventHandler)
        SuspendLayout()
        Display.GetDpiScaledSize(228, 20)
        Size = New Size(122, 25)
        Dim moreTagsMenu As New MusicBee.Controls.CustomToolStripMenuItem(Localisation.GetTranslation("Main.menu.More", "More"))
        ' The fields in this Case are left out of the More submenu; most of them appear as
        ' top-level items instead.
        For Each field In Media.Fields.GetValues(Media.FieldOperations.Update, True)
            Select Case field.Code
                Case Media.TagCode.SortAlbumArtist, Media.TagCode.SortArtist, Media.TagCode.SortAlbum, Media.TagCode.Composer, Media.TagCode.DiscAndTrackNo, Media.TagCode.Genre, Media.TagCode.Grouping, Media.TagCode.HasLyrics, Media.TagCode.Title, Media.TagCode.Publisher, Media.TagCode.Year
                    Continue For
            End Select

            moreTagsMenu.DropDownItems.Add(New Controls.CustomToolStripMenuItem(field.DisplayTitle, clickHandler, field.Code))
        Next
        ' Position matters: index 8 is FileSize, 9 is FileDuration and 10 is Title, which the
        ' lines below address directly.
        Items.AddRange(New System.Windows.Forms.ToolStripItem() {New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Artist), clickHandler, Media.TagCode.Artist),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.AlbumArtist), clickHandler, Media.TagCode.AlbumArtist),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Album), clickHandler, Media.TagCode.Album),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Composer), clickHandler, Media.TagCode.Composer),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.DiscAndTrackNo), clickHandler, Media.TagCode.DiscAndTrackNo),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Genre), clickHandler, Media.TagCode.Genre),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Grouping), clickHandler, Media.TagCode.Grouping),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Publisher), clickHandler, Media.TagCode.Publisher),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.FileSize), clickHandler, Media.TagCode.FileSize),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.FileDuration) & " (< 10 secs diff)", clickHandler, Media.TagCode.FileDuration),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Title), clickHandler, Media.TagCode.Title),
                               New Controls.CustomToolStripMenuItem(Media.Fields.GetDisplayTitle(Media.TagCode.Year), clickHandler, Media.TagCode.Year),
                               moreTagsMenu})
        ' Without duplicate handling, the file size and duration items are hidden. With it, the
        ' Title item stays visible but disabled.
        If Not includeDuplicateHandlingItems Then
            Items(8).Visible = False
            Items(9).Visible = False
        Else
            Items(10).Enabled = False
        End If
        ResumeLayout()
    End Sub
End Class
