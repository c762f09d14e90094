Partial Friend NotInheritable Class BarImageRenderer

#Region "Methods"

    ''' <exclude />
    Partial Friend NotInheritable Class ElementReader

#Region "Methods"

        ''' <exclude />
        Friend Sub ReadSkinElements(ByVal file As FilePath2)
            ' Entries are applied in file order, so where two entries touch the same setting the
            ' later one wins. An "element" entry sets a colour, option or image. "variables" loads
            ' colour names, "layout" stores a panel and "root" may load a dependency. Entries with
            ' any other name are skipped.
            Dim elementId As Integer
            ' dependency is declared outside the loop so the catch can name it in the log.
            Dim dependency As String = Nothing
            ' panels is set again for every entry before any branch uses it, so a layout entry
            ' stores into the array chosen for that same entry, never one left over from an
            ' earlier entry.
            Dim panels As ButtonImages()
            ' state is the only holder of the reader. The loop and every case reach the reader
            ' through state.reader, and the margin setting below is given this same object.
            Dim state As New ParseState(Nothing)
            ' The reader is created before the Try. If opening the file throws, the Finally does
            ' not run and the method ends at once.
            state.reader = New SkinFileReader(file)
            ' Element and root entries catch their own errors. A throw from ReadNextElement,
            ' LoadColorNames, a layout entry or the button-state copy leaves this Try, disposes
            ' the reader in the Finally and propagates to the caller.
            Try
                ' One ImageSetting, bound to the parse state, serves all four margin entries. Each
                ' invokes ResolveIndex and then copies setting._value.
                Dim setting As New ImageSetting(Nothing)
                ' The setting is bound to state once, not once per entry, so each margin case
                ' works with whatever entry the loop holds in state.reader at that moment.
                setting._readerRef = state
                ' The delegate is built once outside the loop and reused by the four margin cases,
                ' so every call goes to this one setting and its single _value field.
                Dim resolveIndex As MethodInvoker = AddressOf setting.ResolveIndex
                ' Each pass moves to the next entry. Every read below, whether ReadPanelId,
                ' GetStyle, GetColor, ReadText or an image reader, applies to the entry this call
                ' moved to. The loop ends when ReadNextElement returns False.
                While state.reader.ReadNextElement()
                    ' Each entry picks its target array on its own. A compact entry goes to
                    ' WaveBarElements and sets _skinActive, which this method never clears.
                    If Not state.reader._isCompact Then
                        ' A non-compact entry targets LayoutPanels, the same array BaseOffset is
                        ' taken from once the loop is over.
                        panels = LayoutPanels
                    Else
                        panels = WaveBarElements
                        _skinActive = True
                    End If

                    ' The comparison is ordinal, so the name must be exactly "element" in lower
                    ' case.
                    If String.Compare(state.reader.ElementName, "element", StringComparison.Ordinal) = 0 Then
                        ' Each element entry has its own Try. A failing element is logged and the
                        ' loop goes on, so one bad entry never stops the rest of the file.
                        Try
                            ' The id chooses the case below and is matched exactly, negative ids
                            ' included. It is kept in elementId so the catch can name it in the
                            ' log.
                            elementId = state.reader.ReadPanelId()
                            ' Each case uses the reader method for its kind of value: GetStyle for
                            ' a full colour scheme, GetColor for one colour, ReadText for options
                            ' and the image readers for bitmaps. An id with no case is skipped
                            ' without a log entry.
                            Select Case elementId
                                ' Most cases read one value from the current entry and write it
                                ' over whatever an earlier entry set. A few read nothing and only
                                ' copy styles already held, so for them the content of the entry
                                ' is ignored.
                                Case 642361635
                                    SkinColors.TextColor = state.reader.GetColor(ColorRole.Text)
                                Case 42662102
                                    SkinColors.MainStyle = state.reader.GetStyle()
                                Case 415729634
                                    SkinColors.TitleBar.Caption = state.reader.GetStyle()
                                Case 1489013162
                                    ' The flag is set before the style is read, so it stays True
                                    ' even when GetStyle throws.
                                    _hasInactiveTitleCaption = True
                                    SkinColors.TitleBarInactive.Caption = state.reader.GetStyle()
                                Case 698336928
                                    SkinColors.MainPanel.Headers.Normal = state.reader.GetStyle()
                                Case 595647394
                                    SkinColors.MainPanel.Headers.Hover = state.reader.GetStyle()
                                Case 495305880
                                    SkinColors.StatusLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 885714077
                                    SkinColors.PanelLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 279268961
                                    SkinColors.MainPanel.Palette = state.reader.GetStyle()
                                Case 1380498375
                                    SkinColors.MainPanel.Rows.Selected = state.reader.GetStyle()
                                Case 1510603682
                                    SkinColors.MainPanel.AltRows.Selected = state.reader.GetStyle()
                                Case 598573006
                                    SkinColors.MainPanel.GroupHeader = state.reader.GetStyle()
                                Case 440065357
                                    SkinColors.MainPanel.RowLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 1128738468
                                    SkinColors.MainPanel.EmptyText = state.reader.GetStyle()
                                Case 1269634871
                                    SkinColors.MainPanel.OverlayLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 1509358731
                                    SkinColors.StatusStyle = state.reader.GetStyle()
                                Case 2135659483
                                    SkinColors.MainPanel.Artwork.Normal = state.reader.GetStyle()
                                Case 1769348927
                                    SkinColors.MainPanel.Artwork.Selected = state.reader.GetStyle()
                                Case 88725398
                                    SkinColors.MainPanel.Artwork.Inactive = state.reader.GetStyle()
                                Case 2117206110
                                    SkinColors.MainPanel.Items.Selected = state.reader.GetStyle()
                                    ' The selected hover colour is a lightened copy of the new
                                    ' back colour. A whole Selection.Selected entry later in the
                                    ' file replaces it.
                                    SkinColors.MainPanel.Selection.Selected.HoverColor = ColorScheme.ToLightTone(SkinColors.MainPanel.Items.Selected.BackColor)
                                Case 1226065674
                                    SkinColors.MainPanel.Items.Inactive = state.reader.GetStyle()
                                    ' Same for the inactive state. A whole Selection.Inactive
                                    ' entry later in the file replaces this hover colour.
                                    SkinColors.MainPanel.Selection.Inactive.HoverColor = ColorScheme.ToLightTone(SkinColors.MainPanel.Items.Inactive.BackColor)
                                Case 1039396355
                                    SkinColors.MainPanel.ItemText = state.reader.GetStyle()
                                Case 857874660
                                    SkinColors.MainPanel.ItemLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 1045201006
                                    SkinColors.MainPanel.Tabs.Strip = state.reader.GetStyle()
                                Case 1317175031
                                    SkinColors.MainPanel.Tabs.Active = state.reader.GetStyle()
                                Case 610710186
                                    SkinColors.MainPanel.Tabs.States.Normal = state.reader.GetStyle()
                                Case 1638930408
                                    SkinColors.MainPanel.Tabs.States.Inactive = state.reader.GetStyle()
                                Case 1218812191
                                    SkinColors.SideTabs.Strip = state.reader.GetStyle()
                                Case 692389863
                                    SkinColors.SideTabs.States.Normal = state.reader.GetStyle()
                                Case 670770429
                                    SkinColors.SideTabs.States.Inactive = state.reader.GetStyle()
                                Case 1800360169
                                    SkinColors.Ribbon = state.reader.GetStyle()
                                Case 1095279334
                                    ' Only the hover colour of the menu bar changes here. A whole
                                    ' menu bar style entry later in the file replaces this hover
                                    ' colour, so this entry has to come after that one to last.
                                    SkinColors.MenuBar.HoverColor = state.reader.GetColor(ColorRole.Line)
                                Case 1289952621
                                    ' The flag is set before the read, so a failing read still
                                    ' blocks the derived column colours below.
                                    _hasColumnColors = True
                                    SkinColors.MainPanel.Columns.Normal = state.reader.GetStyle()
                                Case 450862885
                                    ' Unlike the normal column entry, this one leaves
                                    ' _hasColumnColors as it is. A Sections(0) inactive content
                                    ' entry later in the file therefore overwrites the accent,
                                    ' hover and back colours of this style with derived ones.
                                    SkinColors.MainPanel.Columns.Inactive = state.reader.GetStyle()
                                Case 2135563492
                                    SkinColors.MainPanel.Markers.Inactive = state.reader.GetStyle()
                                Case 2054594730
                                    ' This replaces the whole style, including any hover colour
                                    ' derived earlier from Items.Selected.
                                    SkinColors.MainPanel.Selection.Selected = state.reader.GetStyle()
                                Case 2031267230
                                    SkinColors.MainPanel.Selection.Inactive = state.reader.GetStyle()
                                Case 1594109793
                                    SkinColors.MainPanel.InnerTabs.Active = state.reader.GetStyle()
                                Case 1632485307
                                    SkinColors.MainPanel.InnerTabs.States.Inactive = state.reader.GetStyle()
                                Case 1809528558
                                    SkinColors.SearchBox = state.reader.GetStyle()
                                Case 733132960
                                    SkinColors.FilterTextColor = state.reader.GetColor(ColorRole.Text)
                                Case 1717283803
                                    SkinColors.HintTextColor = state.reader.GetColor(ColorRole.Text)
                                Case 75126466
                                    SkinColors.SearchResults = state.reader.GetStyle()
                                Case 516701667
                                    ' Buttons.Face, Frame, Glyph, States, ForeColor and EdgeColor
                                    ' each have their own entry, and each replaces only its own
                                    ' part. Their order among themselves does not change the
                                    ' result.
                                    SkinColors.Controls.Buttons.Face = state.reader.GetStyle()
                                Case 1296636228
                                    SkinColors.Controls.Tooltip = state.reader.GetStyle()
                                Case 1731383843
                                    SkinColors.Controls.Buttons.States.Normal = state.reader.GetStyle()
                                Case 536562932
                                    SkinColors.Controls.TextBoxes.States.Selected = state.reader.GetStyle()
                                Case 577153019
                                    SkinColors.Controls.TextBoxes.ForeColor = state.reader.GetColor(ColorRole.Text)
                                Case 142512317
                                    ' Only the border colour of the style is kept; the other
                                    ' colours of the entry are discarded.
                                    SkinColors.Controls.Buttons.EdgeColor = state.reader.GetStyle().BorderColor
                                Case 30873937
                                    SkinColors.Controls.Sliders.States.Normal = state.reader.GetStyle()
                                Case 1340175665
                                    SkinColors.Controls.Menus.States.Normal = state.reader.GetStyle()
                                Case 465234908
                                    SkinColors.Controls.Menus.ForeColor = state.reader.GetColor(ColorRole.Text)
                                Case 558384255
                                    SkinColors.Controls.Menus.Frame = state.reader.GetStyle()
                                Case 247693116
                                    SkinColors.Controls.Scrollbars.ForeColor = state.reader.GetColor(ColorRole.Text)
                                Case 1974748045
                                    SkinColors.Controls.Scrollbars.EdgeColor = state.reader.GetStyle().BorderColor
                                Case 1769644379
                                    SkinColors.Controls.CheckBoxes.Frame = state.reader.GetStyle()
                                Case 80888889
                                    SkinColors.Controls.TextBoxes.Frame = state.reader.GetStyle()
                                Case 715084868
                                    SkinColors.Controls.Sliders.Frame = state.reader.GetStyle()
                                Case 1815911580
                                    SkinColors.LeftPanel.Content.Normal = state.reader.GetStyle()
                                Case 1938430271
                                    SkinColors.LeftPanel.Content.Inactive = state.reader.GetStyle()
                                Case 1681079883
                                    SkinColors.LeftPanel.Tabs.Strip = state.reader.GetStyle()
                                Case 1821947177
                                    SkinColors.LeftPanel.Tabs.Active = state.reader.GetStyle()
                                Case 429494774
                                    SkinColors.LeftPanel.Tabs.States.Inactive = state.reader.GetStyle()
                                Case 189489293
                                    SkinColors.RightPanel.Content.Normal = state.reader.GetStyle()
                                Case 1948885069
                                    SkinColors.RightPanel.Content.Selected = state.reader.GetStyle()
                                Case 177032478
                                    SkinColors.RightPanel.Content.Inactive = state.reader.GetStyle()
                                Case 431019715
                                    SkinColors.RightPanel.Tabs.Strip = state.reader.GetStyle()
                                Case 921309683
                                    SkinColors.RightPanel.Tabs.Active = state.reader.GetStyle()
                                Case 2133363070
                                    SkinColors.RightPanel.Tabs.States.Normal = state.reader.GetStyle()
                                Case 1966238215
                                    SkinColors.Sections(0).Panel.Title.Normal = state.reader.GetStyle()
                                Case 1502884812
                                    ' The style is held in a local so that the three derived
                                    ' column colours below come from exactly the style this entry
                                    ' read.
                                    Dim normalStyle As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(0).Panel.Content.Normal = normalStyle
                                    ' Column colours are derived from this section style only
                                    ' while no column style has been read. Only the Columns.Normal
                                    ' entry sets _hasColumnColors, yet the flag also blocks the
                                    ' Selected and Inactive derivations. The flag is a field this
                                    ' method never resets, so it still holds on a later call.
                                    If Not _hasColumnColors Then
                                        ' The accent is darkened, the hover colour is a lightened
                                        ' back colour, and the back colour is taken unchanged.
                                        SkinColors.MainPanel.Columns.Normal.AccentColor = ColorScheme.ToDarkTone(normalStyle.AccentColor)
                                        SkinColors.MainPanel.Columns.Normal.HoverColor = ColorScheme.ToLightTone(normalStyle.BackColor)
                                        SkinColors.MainPanel.Columns.Normal.BackColor = normalStyle.BackColor
                                    End If
                                Case 1674118020
                                    Dim selectedStyle As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(0).Panel.Content.Selected = selectedStyle
                                    If Not _hasColumnColors Then
                                        ' Same derivation as for the normal columns, gated by the
                                        ' same flag, which only the normal column entry sets.
                                        SkinColors.MainPanel.Columns.Selected.AccentColor = ColorScheme.ToDarkTone(selectedStyle.AccentColor)
                                        SkinColors.MainPanel.Columns.Selected.HoverColor = ColorScheme.ToLightTone(selectedStyle.BackColor)
                                        SkinColors.MainPanel.Columns.Selected.BackColor = selectedStyle.BackColor
                                    End If
                                Case 1602301005
                                    SkinColors.Sections(0).Panel.Footer.Hover = state.reader.GetStyle()
                                Case 1466812036
                                    ' Both ends of the gradient come from one style: its back
                                    ' colour starts it and GradientEndColor ends it.
                                    Dim gradientStyle1 As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(1).GradientStart = gradientStyle1.BackColor
                                    SkinColors.Sections(1).GradientEnd = gradientStyle1.GradientEndColor
                                Case 1406928688
                                    SkinColors.Sections(1).LabelColor = state.reader.GetColor(ColorRole.Text)
                                Case 123320619
                                    SkinColors.Sections(1).Label = state.reader.GetStyle()
                                Case 813648509
                                    SkinColors.Sections(1).Caption = state.reader.GetStyle()
                                Case 776855210
                                    ' These take the styles as they are when this entry is read.
                                    ' Entries later in the file that replace TrackList.Rows.Normal
                                    ' or the SubItems styles do not reach Player.Caption or
                                    ' Sections(2).
                                    SkinColors.Player.Caption = SkinColors.TrackList.Rows.Normal
                                    SkinColors.Sections(2).Panel.Content.Normal = SkinColors.MainPanel.SubItems.Normal
                                    SkinColors.Sections(2).Panel.Content.Selected = SkinColors.MainPanel.SubItems.Selected
                                    SkinColors.Sections(2).Panel.Content.Inactive = SkinColors.MainPanel.SubItems.Inactive
                                Case 1582843227
                                    ' Only the back colour and GradientEndColor of this style are
                                    ' kept, as the start and end of the Sections(2) gradient. The
                                    ' rest of the style is dropped.
                                    Dim gradientStyle2 As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(2).GradientStart = gradientStyle2.BackColor
                                    SkinColors.Sections(2).GradientEnd = gradientStyle2.GradientEndColor
                                Case 1105995788
                                    SkinColors.Sections(2).Header = state.reader.GetStyle()
                                Case 410386979
                                    ' The whole style is taken first and only its gradient mode is
                                    ' overridden after. With the two lines swapped, GetStyle would
                                    ' restore whatever gradient the entry carries.
                                    SkinColors.Playlist = state.reader.GetStyle()
                                    ' The playlist gradient is always switched off, whatever the
                                    ' style says.
                                    SkinColors.Playlist.GradientStyle = GradientMode.None
                                Case 57201746
                                    SkinColors.PlaylistGridColor = state.reader.GetColor(ColorRole.Line)
                                Case 267277811
                                    SkinColors.DockTabs.States.Inactive = state.reader.GetStyle()
                                Case 716884152
                                    SkinColors.NavTabs.States.Normal = state.reader.GetStyle()
                                Case 675810100
                                    SkinColors.NavTabs.States.Inactive = state.reader.GetStyle()
                                Case 1556101628
                                    SkinColors.Ticker = state.reader.GetStyle()
                                Case 437524762
                                    SkinColors.Badges.Normal = state.reader.GetStyle()
                                Case 365902169
                                    SkinColors.ViewTabs.Strip = state.reader.GetStyle()
                                Case 1387973856
                                    SkinColors.ViewTabs.Active = state.reader.GetStyle()
                                Case 789637187
                                    SkinColors.ViewTabs.States.Inactive = state.reader.GetStyle()
                                Case 516422112
                                    SkinColors.BottomPanel.Title.Normal = state.reader.GetStyle()
                                Case 256756962
                                    SkinColors.BottomPanel.Content.Normal = state.reader.GetStyle()
                                Case 1799678595
                                    SkinColors.BottomPanel.Content.Hover = state.reader.GetStyle()
                                Case 428625929
                                    SkinColors.BottomPanel.Content.Selected = state.reader.GetStyle()
                                Case 2100672373
                                    SkinColors.BottomPanel.Content.Inactive = state.reader.GetStyle()
                                Case 1449231045
                                    SkinColors.BottomPanel.Footer.Normal = state.reader.GetStyle()
                                Case 1033188844
                                    SkinColors.BottomPanel.Background = state.reader.GetStyle()
                                Case 2065808632
                                    SkinColors.BottomPanel.Tabs.Active = state.reader.GetStyle()
                                Case 693753909
                                    SkinColors.ArtistPanel = state.reader.GetStyle()
                                Case 355898194
                                    ' CompactPanel starts from MainPanel as it is now, then takes
                                    ' SubItems as its items. MainPanel entries later in the file
                                    ' do not reach it.
                                    SkinColors.CompactPanel = SkinColors.MainPanel
                                    SkinColors.CompactPanel.Items = SkinColors.MainPanel.SubItems
                                Case 1033908931
                                    SkinColors.ToolButtons.Normal = state.reader.GetStyle()
                                    ' No other entry in this method sets ToolButtons.Hover. After
                                    ' this entry it matches the normal style read here until the
                                    ' next such entry.
                                    SkinColors.ToolButtons.Hover = SkinColors.ToolButtons.Normal
                                Case 54555353
                                    SkinColors.Visualizer.Bars = state.reader.GetStyle()
                                Case 216045803
                                    SkinColors.Visualizer.Peaks = state.reader.GetStyle()
                                Case 928297396
                                    SkinColors.Visualizer.GridColor = state.reader.GetColor(ColorRole.Line)
                                Case 1903372575
                                    SkinColors.Sidebar = state.reader.GetStyle()
                                Case 641486254
                                    ' The background is replaced first so that the border clear
                                    ' below is not undone by the same assignment.
                                    SkinColors.AlbumList.Background = state.reader.GetStyle()
                                    ' The album list background starts without a border. An entry
                                    ' setting only its border colour restores one if it comes
                                    ' later.
                                    SkinColors.AlbumList.Background.BorderColor = Color.Empty
                                Case 1127544461
                                    ' The track list row style also feeds the inactive header
                                    ' accent, but only through a track rows normal entry placed
                                    ' after this one in the file.
                                    SkinColors.TrackList.RowStyle = state.reader.GetStyle()
                                    ' Equalizer.Bands takes the row style but keeps its own hover
                                    ' colour, saved before the assignment and restored after it. A
                                    ' later equalizer bands entry replaces all of it.
                                    Dim hoverColor As Color = SkinColors.Equalizer.Bands.HoverColor
                                    SkinColors.Equalizer.Bands = SkinColors.TrackList.RowStyle
                                    SkinColors.Equalizer.Bands.HoverColor = hoverColor
                                Case 755135534
                                    SkinColors.AlbumList.RowStyle = state.reader.GetStyle()
                                Case 1300540649
                                    SkinColors.ArtistList.RowStyle = state.reader.GetStyle()
                                Case 455978150
                                    SkinColors.AlbumList.GridColor = state.reader.GetColor(ColorRole.Line)
                                Case 1505238198
                                    SkinColors.ArtistList.GridColor = state.reader.GetColor(ColorRole.Line)
                                Case 558150028
                                    SkinColors.AlbumList.Rows.Hover = state.reader.GetStyle()
                                Case 868256088
                                    SkinColors.ArtistList.Rows.Hover = state.reader.GetStyle()
                                Case 132708891
                                    SkinColors.TrackList.Rows.Selected = state.reader.GetStyle()
                                Case 1981687998
                                    SkinColors.AlbumList.Headers.Normal = state.reader.GetStyle()
                                Case 721501423
                                    SkinColors.AlbumList.Divider = state.reader.GetStyle()
                                Case 649985586
                                    SkinColors.ArtistList.Divider = state.reader.GetStyle()
                                Case 846742386
                                    SkinColors.ArtistList.Headers.Inactive = state.reader.GetStyle()
                                Case 40518038
                                    SkinColors.AlbumList.Summary = state.reader.GetStyle()
                                Case 789558653
                                    SkinColors.TrackList.Selection = state.reader.GetStyle()
                                    ' The mini list selection follows the track list selection. A
                                    ' later MiniList or MiniList selection entry overrides it.
                                    SkinColors.MiniList.Selection = SkinColors.TrackList.Selection
                                Case 735796205
                                    Dim albumSelection As ColorScheme = state.reader.GetStyle()
                                    ' Back stays back, the accent becomes the selection border and
                                    ' the style's border becomes the divider colour.
                                    SkinColors.AlbumList.Selection.BackColor = albumSelection.BackColor
                                    SkinColors.AlbumList.Selection.BorderColor = albumSelection.AccentColor
                                    SkinColors.AlbumList.DividerColor = albumSelection.BorderColor
                                Case 158585009
                                    SkinColors.ArtistList.Focus = state.reader.GetStyle()
                                Case 540612690
                                    ' The artist list selection is split the same three ways as
                                    ' the album list one. The rest of the style is dropped.
                                    Dim artistSelection As ColorScheme = state.reader.GetStyle()
                                    SkinColors.ArtistList.Selection.BackColor = artistSelection.BackColor
                                    SkinColors.ArtistList.Selection.BorderColor = artistSelection.AccentColor
                                    SkinColors.ArtistList.DividerColor = artistSelection.BorderColor
                                Case 1327017872
                                    ' _hasPlayingStyle is set before the read, so it stays True
                                    ' even when GetStyle throws. Nothing in this method sets it
                                    ' back to False.
                                    _hasPlayingStyle = True
                                    SkinColors.TrackList.Playing = state.reader.GetStyle()
                                Case 455466111
                                    SkinColors.AlbumList.Playing = state.reader.GetStyle()
                                Case 1427648525
                                    SkinColors.ArtistList.Playing = state.reader.GetStyle()
                                Case 1725314091
                                    SkinColors.TrackList.TextColor = state.reader.GetColor(ColorRole.Text)
                                Case 1049614006
                                    SkinColors.AlbumList.TextColor = state.reader.GetColor(ColorRole.Text)
                                Case 1512779771
                                    SkinColors.TrackList.PlayingTextColor = state.reader.GetColor(ColorRole.Text)
                                Case 713098800
                                    SkinColors.ArtistList.PlayingTextColor = state.reader.GetColor(ColorRole.Text)
                                Case 110965557
                                    SkinColors.ArtistList.SelectedTextColor = state.reader.GetColor(ColorRole.Text)
                                Case 1607027776
                                    SkinColors.AlbumList.GroupTextColor = state.reader.GetColor(ColorRole.Text)
                                Case 1529689012
                                    SkinColors.ArtistList.GroupTextColor = state.reader.GetColor(ColorRole.Text)
                                Case 2115215608
                                    SkinColors.NowPlaying = state.reader.GetStyle()
                                Case 1284560558
                                    SkinColors.UpNext = state.reader.GetStyle()
                                Case 145809653
                                    SkinColors.AlbumList.Scroll = state.reader.GetStyle()
                                Case 1051588572
                                    SkinColors.AlbumList.Thumb = state.reader.GetStyle()
                                Case 132313168
                                    SkinColors.AlbumList.Empty = state.reader.GetStyle()
                                Case 431369991
                                    ' MiniList is rebuilt from the whole TrackList set, so
                                    ' MiniList entries read earlier are lost and only later ones
                                    ' survive. The playing accent is cleared and the background
                                    ' comes from this entry.
                                    SkinColors.MiniList = SkinColors.TrackList
                                    SkinColors.MiniList.Playing.AccentColor = Color.Empty
                                    SkinColors.MiniList.Background = state.reader.GetStyle()
                                Case 351526093
                                    SkinColors.MiniList.Playing = state.reader.GetStyle()
                                Case 46453789
                                    SkinColors.QueueList.Background = state.reader.GetStyle()
                                Case 1307774250
                                    SkinColors.QueueList.Selection = state.reader.GetStyle()
                                Case 1963946163
                                    SkinColors.QueueList.Playing = state.reader.GetStyle()
                                Case 428881361
                                    SkinColors.QueueList.PlayingLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 1826038738
                                    SkinColors.PopupPanel.Tabs.States.Normal = state.reader.GetStyle()
                                Case 669577116
                                    SkinColors.DetailList.Background = state.reader.GetStyle()
                                Case 341315186
                                    SkinColors.DetailList.Rows.Normal = state.reader.GetStyle()
                                Case 583969005
                                    SkinColors.DetailList.Rows.Selected = state.reader.GetStyle()
                                Case 1065795385
                                    SkinColors.DetailList.Group = state.reader.GetStyle()
                                Case 2072665534
                                    SkinColors.DetailList.Selection = state.reader.GetStyle()
                                Case 1925706246
                                    SkinColors.Equalizer.Bands = state.reader.GetStyle()
                                Case 1409745715
                                    SkinColors.Lyrics = state.reader.GetStyle()
                                Case 836826296
                                    SkinColors.LyricsLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 1193816865
                                    SkinColors.ProgressBar.Normal = state.reader.GetStyle()
                                Case 1232503143
                                    SkinColors.ProgressBar.Inactive = state.reader.GetStyle()
                                Case 232466771
                                    SkinColors.FilterTabs.States.Normal = state.reader.GetStyle()
                                Case 1354829639
                                    SkinColors.Player.Time = state.reader.GetStyle()
                                Case 323589230
                                    SkinColors.Player.Shuffle.Normal = state.reader.GetStyle()
                                Case 1299922867
                                    ' MenuButton copies the whole button set only at the
                                    ' Player.Buttons hover entry, so this normal style reaches
                                    ' MenuButton only if it comes before that entry.
                                    SkinColors.Player.Buttons.Normal = state.reader.GetStyle()
                                Case 1849223614
                                    SkinColors.Player.Buttons.Hover = state.reader.GetStyle()
                                    ' MenuButton takes the full button set once the hover style is
                                    ' in. A MenuButton.Normal entry read earlier is overwritten by
                                    ' this.
                                    SkinColors.Player.MenuButton = SkinColors.Player.Buttons
                                Case 1362064448
                                    ' Pressed, Selected and Inactive button styles read after the
                                    ' hover entry stay out of MenuButton, which took its copy at
                                    ' that entry.
                                    SkinColors.Player.Buttons.Pressed = state.reader.GetStyle()
                                Case 1258594140
                                    SkinColors.Player.Buttons.Selected = state.reader.GetStyle()
                                Case 676395226
                                    SkinColors.Player.Buttons.Inactive = state.reader.GetStyle()
                                Case 978388434
                                    ' Only the border colour is kept, in a field of this class
                                    ' rather than in SkinColors.
                                    _panelSeparatorColor = state.reader.GetStyle().BorderColor
                                Case 549790950
                                    SkinColors.Player.NextButton.Normal = state.reader.GetStyle()
                                Case 551864024
                                    SkinColors.Player.PlayButton.Inactive = state.reader.GetStyle()
                                Case 1357835021
                                    SkinColors.Player.PlayButton.Hover = state.reader.GetStyle()
                                Case 873420879
                                    SkinColors.Player.StopButton.Hover = state.reader.GetStyle()
                                Case 667879298
                                    SkinColors.Player.NextButton.Hover = state.reader.GetStyle()
                                Case 2025422523
                                    SkinColors.Player.VolumeButton.Normal = state.reader.GetStyle()
                                Case 1634577882
                                    SkinColors.Player.VolumeButton.Hover = state.reader.GetStyle()
                                Case 481338713
                                    SkinColors.Player.Volume = state.reader.GetStyle()
                                Case 1414196927
                                    SkinColors.Player.Equalizer.Normal = state.reader.GetStyle()
                                Case 1509018876
                                    SkinColors.Player.Scrobble.Normal = state.reader.GetStyle()
                                Case 1981572331
                                    SkinColors.Player.Scrobble.Hover = state.reader.GetStyle()
                                Case 40761378
                                    SkinColors.Player.Scrobble.Selected = state.reader.GetStyle()
                                Case 1109605343
                                    SkinColors.Player.MenuButton.Normal = state.reader.GetStyle()
                                Case 391582139
                                    SkinColors.Player.Prev.Hover = state.reader.GetStyle()
                                Case 2072087919
                                    SkinColors.Player.Pause.Normal = state.reader.GetStyle()
                                Case 1312228732
                                    SkinColors.Player.SeparatorColor = state.reader.GetStyle().BorderColor
                                Case 1058835523
                                    SkinColors.Player.Love.Normal = state.reader.GetStyle()
                                Case 668395143
                                    SkinColors.Player.Love.Selected = state.reader.GetStyle()
                                Case 1002234970
                                    SkinColors.Player.Ban.Normal = state.reader.GetStyle()
                                Case 840019125
                                    SkinColors.Player.Ban.Inactive = state.reader.GetStyle()
                                Case 1402194620
                                    SkinColors.Player.Tabs.Strip = state.reader.GetStyle()
                                Case 1817408247
                                    SkinColors.Player.Tabs.Active = state.reader.GetStyle()
                                Case 665396152
                                    ' Styling these tabs turns system tabs off. Nothing in this
                                    ' method turns them back on.
                                    DisplayConfig.UseSystemTabs = False
                                    SkinColors.Player.Tabs.States.Normal = state.reader.GetStyle()
                                Case 1923402005
                                    ' Only the accent of the hover indicator is set. Its other
                                    ' colours keep their earlier values, and the normal and
                                    ' selected indicator accents have their own entries.
                                    SkinColors.Player.Indicators.Hover.AccentColor = state.reader.GetColor(ColorRole.Line)
                                Case 1612476165
                                    SkinColors.Player.Waveform = state.reader.GetStyle()
                                Case 1352959644
                                    SkinColors.Player.Spectrum = state.reader.GetStyle()
                                Case 1147780871
                                    SkinColors.Player.SpectrumLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 1380932793
                                    SkinColors.TaskbarColor = state.reader.GetColor(ColorRole.Line)
                                Case 1148802185
                                    SkinColors.FrameLineColor = state.reader.GetColor(ColorRole.Line)
                                Case 1506082618
                                    SkinColors.TitleBar.Start = state.reader.GetStyle()
                                Case 1832301390
                                    SkinColors.TitleBar.End = state.reader.GetStyle()
                                Case 1278778846
                                    Dim penStyle As ColorScheme = state.reader.GetStyle()
                                    ' Border, back and accent of one style feed three separate
                                    ' pens.
                                    SkinColors.Pens.Border = penStyle.BorderColor
                                    SkinColors.Pens.Back = penStyle.BackColor
                                    SkinColors.Pens.Highlight = penStyle.AccentColor
                                Case 66731100
                                    ' The style goes to a local because both its back and border
                                    ' colours are used, first to set Line and then to decide
                                    ' whether LineAlt changes.
                                    Dim lineStyle As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Pens.Line = lineStyle.BackColor
                                    ' LineAlt is set only when the border differs from the back
                                    ' colour; otherwise it keeps its earlier value.
                                    If lineStyle.BorderColor <> lineStyle.BackColor Then
                                        SkinColors.Pens.LineAlt = lineStyle.BorderColor
                                    End If
                                Case 217799158
                                    SkinColors.Pens.Shadow = state.reader.GetColor(ColorRole.Line)
                                Case 427212835
                                    SkinColors.Pens.Text = state.reader.GetColor(ColorRole.Text)
                                Case 1842420099
                                    ' Pens.Focus is built from three entries, the accent here and
                                    ' the back and border colours further down. Each sets one
                                    ' colour and leaves the other two, so their order does not
                                    ' matter.
                                    SkinColors.Pens.Focus.AccentColor = state.reader.GetColor(ColorRole.Line)
                                Case 1067992713
                                    SkinColors.Pens.SelectedText = state.reader.GetColor(ColorRole.Text)
                                Case 396634296
                                    SkinColors.Pens.Separator = state.reader.GetColor(ColorRole.Line)
                                Case 2069422305
                                    SkinColors.Pens.Fill = state.reader.GetStyle()
                                Case 277945794
                                    ' BordersActive is only ever switched on here. "false" or any
                                    ' other text leaves it as it was.
                                    If String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        Settings.SkinSettings.BordersActive = True
                                    End If
                                Case 2100509242
                                    ' Boolean options are True only for "true" in any case. "yes",
                                    ' "1", empty text and anything else give False.
                                    DisplayConfig.DarkIcons = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 1554269380
                                    ' Integer.TryParse writes 0 when it fails. Unparsable text
                                    ' therefore sets the option to 0 rather than keeping its
                                    ' earlier value. The same holds for every numeric option in
                                    ' this Select.
                                    Integer.TryParse(state.reader.ReadText(), DisplayConfig.Opacity)
                                Case 1565748559
                                    ' ScrollbarOverridden is set whatever the value, so an
                                    ' explicit "false" still marks the scrollbar as set by the
                                    ' skin.
                                    DisplayConfig.ScrollbarOverridden = True
                                    DisplayConfig.CustomScrollbar = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 89467480
                                    DisplayConfig.TransparentPanels = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 1620990282
                                    DisplayConfig.ShowPlayerBorder = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 2102927665
                                    DisplayConfig.ShowPlayerShadow = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 481567871
                                    ' The margin takes whatever value ResolveIndex leaves in
                                    ' setting._value. The same applies to the other three margins.
                                    resolveIndex.Invoke()
                                    ' Each margin case takes the same two steps, invoking first
                                    ' and then copying _value. The other order would copy the
                                    ' value left in the shared setting by the previous margin
                                    ' entry.
                                    DisplayConfig.Margins.Left = setting._value
                                Case 1680088117
                                    Integer.TryParse(state.reader.ReadText(), DisplayConfig.IconSize)
                                    ' The parsed size is mapped through DisplayScale.ScaleTable,
                                    ' so a failed parse hands it 0.
                                    DisplayConfig.IconSize = DisplayScale.ScaleTable(DisplayConfig.IconSize)
                                Case 320317002
                                    Integer.TryParse(state.reader.ReadText(), DisplayConfig.CornerRadius)
                                    ' CornerRadius is capped at 10 with no lower bound. 25 becomes
                                    ' 10, and a negative value is kept.
                                    If DisplayConfig.CornerRadius > 10 Then
                                        DisplayConfig.CornerRadius = 10
                                    End If
                                Case 461607526
                                    DisplayConfig.ShowGridLines = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 926136730
                                    DisplayConfig.RoundedCorners = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 2145255028
                                    DisplayConfig.UseGradients = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 1016108947
                                    DisplayConfig.UseShadows = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 464044808
                                    DisplayConfig.ShowHeader = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                    ' ShowHeaderActive follows ShowHeader only while
                                    ' Settings.SkinSettings.ReservedFlag is False.
                                    If Not Settings.SkinSettings.ReservedFlag Then
                                        DisplayConfig.ShowHeaderActive = DisplayConfig.ShowHeader
                                    End If
                                Case 512591286
                                    ' Above maps to Top, Below to Bottom, Center to Fill, and any
                                    ' other text to Left.
                                    If String.Compare(state.reader.ReadText(), "Above", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        DisplayConfig.TabPosition = DockStyle.Top
                                    ElseIf String.Compare(state.reader.ReadText(), "Below", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        DisplayConfig.TabPosition = DockStyle.Bottom
                                    ElseIf String.Compare(state.reader.ReadText(), "Center", StringComparison.OrdinalIgnoreCase) = 0 Then
                                        DisplayConfig.TabPosition = DockStyle.Fill
                                    Else
                                        DisplayConfig.TabPosition = DockStyle.Left
                                    End If
                                Case 1672185641
                                    ' Enum.TryParse is case-sensitive and also accepts numeric
                                    ' text as the underlying value. Text that matches nothing
                                    ' leaves the zero value of ControlId in the option.
                                    [Enum].TryParse(Of ControlId)(state.reader.ReadText(), DisplayConfig.DefaultPanel)
                                Case 1747946696
                                    [Enum].TryParse(Of ControlId)(state.reader.ReadText(), DisplayConfig.SecondaryPanel)
                                Case 258658650
                                    DisplayConfig.ShowTabIcons = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 817361648
                                    DisplayConfig.InvertIcons = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 635617972
                                    ' The text is read once into a local, so the separator rewrite
                                    ' and the parse work on the same text.
                                    Dim numberText As String = state.reader.ReadText()
                                    ' The number is rewritten to use
                                    ' AppEnvironment.DecimalSeparator. With '.', "1,5" becomes
                                    ' "1.5"; with ',', "1.5" becomes "1,5". Grouped text such as
                                    ' "1,234.5" ends up with two separators and fails.
                                    ' Double.TryParse here uses the current culture.
                                    If AppEnvironment.DecimalSeparator = "."c Then
                                        numberText = numberText.Replace(","c, "."c)
                                    Else
                                        numberText = numberText.Replace("."c, AppEnvironment.DecimalSeparator)
                                    End If
                                    Double.TryParse(numberText, DisplayConfig.LineSpacing)
                                Case 2006628611
                                    ' A failed parse writes 0 here as well. Unlike icon size, tab
                                    ' height and panel spacing, font size and header height are
                                    ' used as parsed, with no scaling step.
                                    Integer.TryParse(state.reader.ReadText(), DisplayConfig.FontSize)
                                Case 1318377678
                                    Integer.TryParse(state.reader.ReadText(), DisplayConfig.HeaderHeight)
                                Case 2035508615
                                    DisplayConfig.ShowStatusBar = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case 688282679
                                    ' The splash image is replaced only when the splash screen is
                                    ' enabled. The old one is disposed first, so nothing else may
                                    ' still draw it.
                                    If Settings.ShowSplashScreen Then
                                        IconResources.GetSplashScreen().Dispose()
                                        IconResources.SetSplashScreen(state.reader.ReadImage())
                                    End If
                                Case 1513069963
                                    IconResources.CheckTickSmallDisabledIcon = state.reader.ReadScaledImage()
                                Case 1880987559
                                    IconResources.SpareBitmapRn = state.reader.ReadImage()
                                Case 2071347177
                                    IconResources.SpareBitmapRu = state.reader.ReadScaledImage()
                                Case 660877551
                                    ' The current image is disposed once the new one has been read,
                                    ' so no other holder may keep using it. The same applies to
                                    ' every entry here that calls Dispose.
                                    Dim newDragIcon As Bitmap = state.reader.ReadImage()
                                    IconResources.DragIcon.Dispose()
                                    IconResources.DragIcon = newDragIcon
                                Case 2091136701
                                    IconResources.FolderIconsImage = state.reader.ReadScaledImage()
                                    ' IsFolderIconsLoaded is set only after the read returns, so a
                                    ' failing read leaves it unchanged.
                                    IconResources.IsFolderIconsLoaded = True
                                Case 1930945923
                                    IconResources.LastFmLoveIcon = state.reader.ReadScaledImage()
                                Case 558083821
                                    ' Only slot 0 of the icon array is replaced. Any other slots
                                    ' keep what they held. The same holds for each entry here that
                                    ' writes slot 0 of an icon array.
                                    IconResources.MusicLibraryIcons(0) = state.reader.ReadTintedImage()
                                Case 187421471
                                    IconResources.InboxIcons(0) = state.reader.ReadTintedImage()
                                Case 507454711
                                    IconResources.HistoryIcons(0) = state.reader.ReadTintedImage()
                                Case 2039839038
                                    IconResources.SearchResultsIcons(0) = state.reader.ReadTintedImage()
                                Case 246813575
                                    IconResources.PlaylistAutoDjIcons(0) = state.reader.ReadTintedImage()
                                Case 919938282
                                    IconResources.LockIcon = state.reader.ReadTintedImage()
                                Case 438517797
                                    IconResources.ArtistIcons(0) = state.reader.ReadTintedImage()
                                Case 2030544337
                                    IconResources.StorageNetworkDriveIcon = state.reader.ReadTintedImage()
                                Case 627559643
                                    IconResources.StorageLocalDriveIcon = state.reader.ReadTintedImage()
                                Case 149796374
                                    IconResources.StorageRemovableDriveIcon = state.reader.ReadTintedImage()
                                Case 1824694134
                                    IconResources.SpareBitmapTk = state.reader.ReadScaledImage()
                                Case 1921835931
                                    IconResources.PlayButtonIcons(0).Dispose()
                                    IconResources.PlayButtonIcons(0) = state.reader.ReadTintedImage()
                                Case 717711857
                                    IconResources.PauseButtonIcons(0) = state.reader.ReadScaledImage()
                                Case 1650336927
                                    IconResources.StopButtonIcons(0) = state.reader.ReadScaledImage()
                                Case 2052821860
                                    IconResources.NextButtonIcons(0).Dispose()
                                    IconResources.NextButtonIcons(0) = state.reader.ReadTintedImage()
                                Case 131987068
                                    IconResources.PreviousButtonIcons(0) = state.reader.ReadScaledImage()
                                Case 1110147132
                                    IconResources.RepeatButtonIcons(0).Dispose()
                                    IconResources.RepeatButtonIcons(0) = state.reader.ReadTintedImage()
                                Case 299336411
                                    IconResources.EqualizerButtonIcons(0).Dispose()
                                    IconResources.EqualizerButtonIcons(0) = state.reader.ReadTintedImage()
                                    ' _hasEqualizerIcons is set only after the new icon is read.
                                    _hasEqualizerIcons = True
                                Case 676998968
                                    IconResources.PlayingAlertIcon = state.reader.ReadTintedImage()
                                Case 575429407
                                    IconResources.PlayingAlertPausedIconMirrored = state.reader.ReadTintedImage()
                                Case 1659905949
                                    IconResources.NowPlayingOverlay = state.reader.ReadTintedImage()
                                    ' HasNowPlayingOverlay is set only after the overlay is read.
                                    IconResources.HasNowPlayingOverlay = True
                                Case 1392457410
                                    IconResources.NowPlayingMarker = state.reader.ReadScaledImage()
                                Case 455526485
                                    IconResources.SpareIconsQc(0) = state.reader.ReadScaledImage()
                                Case 1891372984
                                    IconResources.FolderIcons(0) = state.reader.ReadTintedImage()
                                    ' HasFolderIcons is set only after the read returns, so a
                                    ' failing read leaves it as it was.
                                    IconResources.HasFolderIcons = True
                                Case 1576312359
                                    Dim iconSheet As Bitmap = state.reader.ReadImage()
                                    ' The sheet is cut into as many tiles as the square root of
                                    ' its width, each that many pixels wide and the full sheet
                                    ' height. A 256-pixel-wide sheet gives 16 tiles of 16 pixels.
                                    ' CInt rounds the root, so a 300-pixel sheet gives 17 tiles
                                    ' covering 289 pixels and ignores the last 11 columns.
                                    Dim tileSize As Integer = CInt(Math.Sqrt(iconSheet.Width))
                                    ' ExtraIcons is replaced before any tile is cut, so the
                                    ' earlier array is gone even if cutting fails. An upper bound
                                    ' of tileSize - 1 gives exactly tileSize slots.
                                    IconResources.ExtraIcons = New Bitmap(tileSize - 1) {}
                                    Dim tileBounds As New Rectangle(0, 0, tileSize, iconSheet.Height)
                                    ' Tiles are taken left to right by moving the rectangle to its
                                    ' own right edge. With a 288-pixel sheet the root rounds up to
                                    ' 17, and the last tile would end at pixel 289, past the edge.
                                    ' A tile outside the sheet makes Clone throw. The element
                                    ' catch logs it, and ExtraIcons keeps the tiles cut so far,
                                    ' with Nothing in the remaining slots.
                                    Try
                                        For tileIndex As Integer = 0 To tileSize - 1
                                            ' Tile n starts at X n × tileSize. With 16-pixel tiles
                                            ' the tile at index 3 covers columns 48 to 63, and
                                            ' each clone is passed through ImageLoader.Optimize
                                            ' before it is stored.
                                            IconResources.ExtraIcons(tileIndex) = ImageLoader.Optimize(iconSheet.Clone(tileBounds, System.Drawing.Imaging.PixelFormat.Format32bppPArgb))
                                            tileBounds.X = tileBounds.Right
                                        Next
                                    Finally
                                        ' The sheet is disposed whether cutting succeeds or not.
                                        ' Bitmap.Clone makes each tile a bitmap of its own, so the
                                        ' stored tiles do not depend on the sheet.
                                        iconSheet.Dispose()
                                    End Try
                                Case 1646998749
                                    IconResources.RatingStarsImage = state.reader.ReadScaledImage()
                                Case 294702731
                                    IconResources.TitleBarImage = state.reader.ReadImage()
                                Case 2043008185
                                    IconResources.TitleBarLeftImage = state.reader.ReadImage()
                                Case 680370427
                                    IconResources.TitleBarRightImage = state.reader.ReadImage()
                                Case 1247246715
                                    IconResources.StatusBarImage = state.reader.ReadImage()
                                Case 1652300762
                                    IconResources.PanelHeaderImage = state.reader.ReadImage()
                                Case 417864278
                                    IconResources.PanelFooterImage = state.reader.ReadImage()
                                Case 600796000
                                    IconResources.TabImage = state.reader.ReadImage()
                                Case 32512621
                                    IconResources.TabSelectedImage = state.reader.ReadImage()
                                ' Either id sets the same image; whichever appears later in the
                                ' file wins.
                                Case 107356311, 1848102868
                                    IconResources.MinimiseButtonImage = state.reader.ReadScaledImage()
                                Case 1864684759, 1865602263
                                    IconResources.MenuButtonImage = state.reader.ReadScaledImage()
                                Case 323745260, 1930140599
                                    IconResources.MiniPlayerButtonImage = state.reader.ReadScaledImage()
                                Case -35329384
                                    SkinColors.DimTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -35660577
                                    SkinColors.HighlightTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -790249177
                                    SkinColors.LinkColor = state.reader.GetColor(ColorRole.Text)
                                Case -513307714
                                    ' This replaces the whole footer style, the hover colour
                                    ' included. A footer hover entry has to come after this one
                                    ' for its colour to last.
                                    SkinColors.FooterStyle = state.reader.GetStyle()
                                Case -1696672775
                                    ' Only the hover colour of the footer changes, read with the
                                    ' text role. Its other colours keep the values the footer
                                    ' style entry gave them.
                                    SkinColors.FooterStyle.HoverColor = state.reader.GetColor(ColorRole.Text)
                                Case -2143113511
                                    SkinColors.FooterLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -1233618
                                    SkinColors.HeaderStyle = state.reader.GetStyle()
                                Case -703066027
                                    SkinColors.SplitterStyle = state.reader.GetStyle()
                                Case -2092182359
                                    SkinColors.GridLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -1886022506
                                    SkinColors.MainPanel.Rows.Normal = state.reader.GetStyle()
                                Case -1259481447
                                    SkinColors.MainPanel.AltRows.Normal = state.reader.GetStyle()
                                Case -9730090
                                    SkinColors.MainPanel.AltRows.Hover = state.reader.GetStyle()
                                Case -324380038
                                    SkinColors.MainPanel.ColumnLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -1375236156
                                    SkinColors.MainPanel.ColumnHeader = state.reader.GetStyle()
                                Case -262466487
                                    SkinColors.MainPanel.Overlay = state.reader.GetStyle()
                                    ' Ribbon follows the overlay style with its gradient off. A
                                    ' direct ribbon entry later in the file replaces it, and one
                                    ' earlier is overwritten.
                                    SkinColors.Ribbon = SkinColors.MainPanel.Overlay
                                    SkinColors.Ribbon.GradientStyle = GradientMode.None
                                Case -214584038
                                    SkinColors.MainPanel.Tracks.Normal = state.reader.GetStyle()
                                Case -1525478667
                                    SkinColors.MainPanel.Tracks.Selected = state.reader.GetStyle()
                                Case -1951105063
                                    SkinColors.MainPanel.Tracks.Inactive = state.reader.GetStyle()
                                Case -81170906
                                    SkinColors.MainPanel.Caption = state.reader.GetStyle()
                                Case -1127744885
                                    ' Sections(1) picks up this style only through the entry that
                                    ' copies the item styles into it, and only if that entry comes
                                    ' after this one.
                                    SkinColors.MainPanel.Items.Normal = state.reader.GetStyle()
                                    ' A dark item background gets a fixed grey hover accent. Dark
                                    ' here means brightness under 0.25 on a 0 to 1 scale: RGB(40,
                                    ' 40, 40) is about 0.16 and qualifies. A lighter background
                                    ' leaves the hover accent as it was.
                                    If SkinColors.MainPanel.Items.Normal.BackColor.GetBrightness() < 0.25 Then
                                        SkinColors.MainPanel.Items.Hover.AccentColor = Color.FromArgb(100, 100, 100)
                                    End If
                                Case -1321724196
                                    ' The SubItems styles are copied into Sections(2) and
                                    ' CompactPanel by entries that read nothing themselves. Place
                                    ' these SubItems entries before those copy entries, or the
                                    ' copies miss them.
                                    SkinColors.MainPanel.SubItems.Normal = state.reader.GetStyle()
                                Case -589868747
                                    SkinColors.MainPanel.SubItems.Selected = state.reader.GetStyle()
                                Case -675187223
                                    SkinColors.MainPanel.SubItems.Inactive = state.reader.GetStyle()
                                Case -1972439066
                                    SkinColors.Scrubber = state.reader.GetStyle()
                                Case -781812524
                                    SkinColors.SideTabs.Active = state.reader.GetStyle()
                                Case -1508313755
                                    SkinColors.Tooltip = state.reader.GetStyle()
                                Case -1492325286
                                    SkinColors.MenuBar = state.reader.GetStyle()
                                Case -1215982061
                                    SkinColors.Toolbar = state.reader.GetStyle()
                                Case -1943764915
                                    ' Only the toolbar hover colour changes, read with the line
                                    ' role. A whole toolbar entry placed after this one replaces
                                    ' it.
                                    SkinColors.Toolbar.HoverColor = state.reader.GetColor(ColorRole.Line)
                                Case -170581859
                                    ' This entry does not set _hasColumnColors. A Sections(0)
                                    ' selected content entry later in the file therefore
                                    ' overwrites the accent, hover and back colours of this style
                                    ' with derived ones.
                                    SkinColors.MainPanel.Columns.Selected = state.reader.GetStyle()
                                Case -96905193
                                    SkinColors.MainPanel.InnerTabs.Strip = state.reader.GetStyle()
                                Case -713878242
                                    ' Styling these tabs also turns system tabs off, with no way
                                    ' back in this method.
                                    DisplayConfig.UseSystemTabs = False
                                    SkinColors.MainPanel.InnerTabs.States.Normal = state.reader.GetStyle()
                                Case -839283662
                                    SkinColors.SearchTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -1559164483
                                    SkinColors.Controls.TextBoxes.Face = state.reader.GetStyle()
                                Case -752920251
                                    SkinColors.Controls.CheckBoxes.Face = state.reader.GetStyle()
                                Case -450708425
                                    SkinColors.Controls.TextBoxes.States.Normal = state.reader.GetStyle()
                                Case -1099919823
                                    SkinColors.Controls.Buttons.States.Selected = state.reader.GetStyle()
                                Case -236486250
                                    SkinColors.Controls.Buttons.ForeColor = state.reader.GetColor(ColorRole.Text)
                                Case -701015269
                                    SkinColors.Controls.TextBoxes.EdgeColor = state.reader.GetStyle().BorderColor
                                Case -1842170377
                                    SkinColors.Controls.Sliders.States.Selected = state.reader.GetStyle()
                                Case -1539499056
                                    SkinColors.Controls.Menus.States.Selected = state.reader.GetStyle()
                                Case -1359867155
                                    SkinColors.Controls.Menus.EdgeColor = state.reader.GetStyle().BorderColor
                                Case -899187593
                                    SkinColors.Controls.Menus.Glyph = state.reader.GetStyle()
                                Case -1239719124
                                    SkinColors.Controls.Sliders.ForeColor = state.reader.GetColor(ColorRole.Text)
                                Case -735695162
                                    SkinColors.Controls.Sliders.EdgeColor = state.reader.GetStyle().BorderColor
                                Case -2119136087
                                    SkinColors.Controls.Buttons.Glyph = state.reader.GetStyle()
                                Case -1031379912
                                    SkinColors.Controls.Sliders.Glyph = state.reader.GetStyle()
                                Case -1642811719
                                    SkinColors.Controls.Scrollbars.States.Normal = state.reader.GetStyle()
                                    ' A scrollbar style turns the custom scrollbar on. A later
                                    ' boolean scrollbar entry of "false" can still turn it off.
                                    DisplayConfig.ScrollbarOverridden = True
                                    DisplayConfig.CustomScrollbar = True
                                Case -71452120
                                    SkinColors.Controls.Scrollbars.States.Selected = state.reader.GetStyle()
                                Case -1402632345
                                    SkinColors.Controls.Scrollbars.Frame = state.reader.GetStyle()
                                Case -756145285
                                    SkinColors.Controls.Scrollbars.Glyph = state.reader.GetStyle()
                                Case -1827842960
                                    SkinColors.Controls.ComboBoxes.States.Selected = state.reader.GetStyle()
                                Case -380514938
                                    SkinColors.Controls.ComboBoxes.ForeColor = state.reader.GetColor(ColorRole.Text)
                                Case -1634844733
                                    SkinColors.Controls.ComboBoxes.EdgeColor = state.reader.GetStyle().BorderColor
                                Case -1412279471
                                    SkinColors.Controls.Buttons.Frame = state.reader.GetStyle()
                                Case -1656915649
                                    SkinColors.LeftPanel.Title.Normal = state.reader.GetStyle()
                                Case -921893860
                                    SkinColors.LeftPanel.Content.Selected = state.reader.GetStyle()
                                Case -2053201074
                                    SkinColors.LeftPanel.Footer.Normal = state.reader.GetStyle()
                                Case -824402133
                                    SkinColors.LeftPanel.Tabs.States.Normal = state.reader.GetStyle()
                                Case -1519282576
                                    SkinColors.RightPanel.Title.Normal = state.reader.GetStyle()
                                Case -1896141019
                                    SkinColors.RightPanel.Footer.Normal = state.reader.GetStyle()
                                Case -1729465999
                                    SkinColors.RightPanel.Tabs.States.Inactive = state.reader.GetStyle()
                                Case -378663287
                                    SkinColors.RightPanel.DividerColor = state.reader.GetStyle().BorderColor
                                Case -121155685
                                    SkinColors.Sections(0).Panel.Content.Hover = state.reader.GetStyle()
                                Case -933729579
                                    Dim inactiveStyle As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(0).Panel.Content.Inactive = inactiveStyle
                                    If Not _hasColumnColors Then
                                        ' Same derivation for inactive columns, also gated by the
                                        ' flag set only by the normal column entry.
                                        SkinColors.MainPanel.Columns.Inactive.AccentColor = ColorScheme.ToDarkTone(inactiveStyle.AccentColor)
                                        SkinColors.MainPanel.Columns.Inactive.HoverColor = ColorScheme.ToLightTone(inactiveStyle.BackColor)
                                        SkinColors.MainPanel.Columns.Inactive.BackColor = inactiveStyle.BackColor
                                    End If
                                Case -860042142
                                    SkinColors.Sections(0).Panel.Footer.Normal = state.reader.GetStyle()
                                Case -1496918519
                                    SkinColors.Sections(0).Header = state.reader.GetStyle()
                                Case -494806462
                                    Dim gradientStyle0 As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(0).GradientStart = gradientStyle0.BackColor
                                    SkinColors.Sections(0).GradientEnd = gradientStyle0.GradientEndColor
                                Case -1584337538
                                    SkinColors.Sections(0).Footer = state.reader.GetStyle()
                                Case -1127583230
                                    ' Sections(1) takes the item styles as they are now; MainPanel
                                    ' item entries later in the file do not reach it.
                                    SkinColors.Sections(1).Panel.Content.Normal = SkinColors.MainPanel.Items.Normal
                                    SkinColors.Sections(1).Panel.Content.Hover = SkinColors.MainPanel.Items.Hover
                                Case -1653661610
                                    ' Sections(1) keeps two gradients. This pair goes to the Alt
                                    ' fields and leaves GradientStart and GradientEnd, which have
                                    ' their own entry, untouched.
                                    Dim altGradientStyle As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(1).AltGradientStart = altGradientStyle.BackColor
                                    SkinColors.Sections(1).AltGradientEnd = altGradientStyle.GradientEndColor
                                Case -708213612
                                    SkinColors.Sections(1).ValueColor = state.reader.GetColor(ColorRole.Text)
                                Case -2012639032
                                    SkinColors.Sections(1).Header = state.reader.GetStyle()
                                Case -1360748974
                                    SkinColors.Sections(1).Value = state.reader.GetStyle()
                                Case -116253170
                                    SkinColors.Sections(1).Footer = state.reader.GetStyle()
                                Case -1406296287
                                    ' The entry that also fills Sections(2) from SubItems sets
                                    ' Player.Caption to TrackList.Rows.Normal. If that entry comes
                                    ' later in the file, it replaces this style.
                                    SkinColors.Player.Caption = state.reader.GetStyle()
                                Case -1555306140
                                    ' The SubItems copy entry sets Content.Normal of Sections(2)
                                    ' but not this divider colour, so the divider keeps the colour
                                    ' derived here even after that copy.
                                    Dim sectionStyle As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(2).Panel.Content.Normal = sectionStyle
                                    SkinColors.Sections(2).Panel.DividerColor = sectionStyle.BlendWithBack(0.1)
                                Case -385326472
                                    ' These content styles are also written by the SubItems copy
                                    ' entry, so whichever of the two entries comes later decides
                                    ' them.
                                    SkinColors.Sections(2).Panel.Content.Selected = state.reader.GetStyle()
                                Case -1380574261
                                    SkinColors.Sections(2).Panel.Content.Inactive = state.reader.GetStyle()
                                Case -125919453
                                    SkinColors.Sections(2).Value = state.reader.GetStyle()
                                Case -1571939249
                                    SkinColors.Stars.Normal = state.reader.GetStyle()
                                Case -775128018
                                    SkinColors.Stars.Selected = state.reader.GetStyle()
                                Case -1134806270
                                    SkinColors.Stars.Inactive = state.reader.GetStyle()
                                Case -906567456
                                    ' Sections must have at least six entries for index 5. An
                                    ' index past its end throws, and the element catch logs it.
                                    Dim gradientStyle5 As ColorScheme = state.reader.GetStyle()
                                    SkinColors.Sections(5).GradientStart = gradientStyle5.BackColor
                                    SkinColors.Sections(5).GradientEnd = gradientStyle5.GradientEndColor
                                Case -2119941704
                                    SkinColors.PlaylistLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -1908960472
                                    SkinColors.DockTabs.Strip = state.reader.GetStyle()
                                Case -1623760940
                                    SkinColors.DockTabs.Active = state.reader.GetStyle()
                                Case -1112411523
                                    SkinColors.DockTabs.States.Normal = state.reader.GetStyle()
                                Case -1476824534
                                    SkinColors.Rating = state.reader.GetStyle()
                                Case -172080681
                                    SkinColors.NavTabs.Strip = state.reader.GetStyle()
                                Case -978127553
                                    SkinColors.NavTabs.Active = state.reader.GetStyle()
                                Case -2106988889
                                    SkinColors.QueueStyle = state.reader.GetStyle()
                                Case 28866927
                                    SkinColors.QueueLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -876189489
                                    SkinColors.ViewTabs.States.Normal = state.reader.GetStyle()
                                Case -917910196
                                    SkinColors.BottomPanel.Footer.Hover = state.reader.GetStyle()
                                Case -457504728
                                    SkinColors.BottomPanel.Tabs.Strip = state.reader.GetStyle()
                                Case -1510942741
                                    SkinColors.BottomPanel.Tabs.States.Normal = state.reader.GetStyle()
                                Case -532519995
                                    SkinColors.BottomPanel.Tabs.States.Inactive = state.reader.GetStyle()
                                Case -1103898206
                                    SkinColors.LyricsPanel = state.reader.GetStyle()
                                Case -1287843368
                                    SkinColors.ToolButtons.Selected = state.reader.GetStyle()
                                Case -1301889798
                                    SkinColors.ToolLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -1013849876
                                    SkinColors.TrackList.Background = state.reader.GetStyle()
                                Case -313141328
                                    SkinColors.AlbumList.Background.BorderColor = state.reader.GetStyle().BorderColor
                                Case -1466577072
                                    SkinColors.ArtistList.Background = state.reader.GetStyle()
                                Case -1422793762
                                    SkinColors.TrackList.GridColor = state.reader.GetColor(ColorRole.Line)
                                Case -839381672
                                    ' Player.Caption follows this style only through the entry
                                    ' that copies TrackList.Rows.Normal into it, and only if this
                                    ' entry comes first.
                                    SkinColors.TrackList.Rows.Normal = state.reader.GetStyle()
                                    ' Header accents are derived from the row styles. The inactive
                                    ' one uses TrackList.RowStyle as it is now, so a row style
                                    ' entry later in the file is not reflected.
                                    SkinColors.TrackList.Headers.Normal.AccentColor = SkinColors.TrackList.Rows.Normal.BackColor
                                    SkinColors.TrackList.Headers.Inactive.AccentColor = ColorScheme.ToLightTone(SkinColors.TrackList.RowStyle.BackColor)
                                Case -156633259
                                    SkinColors.AlbumList.Rows.Normal = state.reader.GetStyle()
                                Case -1879096233
                                    SkinColors.ArtistList.Rows.Normal = state.reader.GetStyle()
                                Case -1593417279
                                    SkinColors.TrackList.Rows.Hover = state.reader.GetStyle()
                                Case -197033539
                                    SkinColors.AlbumList.Rows.Selected = state.reader.GetStyle()
                                    ' A border with alpha 0, Color.Empty included, counts as no
                                    ' selection border.
                                    DisplayConfig.HasRowSelectionBorder = SkinColors.AlbumList.Rows.Selected.BorderColor.A <> 0
                                Case -557446194
                                    SkinColors.ArtistList.Rows.Selected = state.reader.GetStyle()
                                Case -811526649
                                    ' This whole style replaces the header accent that the track
                                    ' rows normal entry derives. A rows normal entry later in the
                                    ' file overwrites this accent again.
                                    SkinColors.TrackList.Headers.Normal = state.reader.GetStyle()
                                    ' HeaderHighlight copies the accent now; later header entries
                                    ' do not update it.
                                    SkinColors.HeaderHighlight.AccentColor = SkinColors.TrackList.Headers.Normal.AccentColor
                                Case -1843223688
                                    SkinColors.ArtistList.Headers.Normal = state.reader.GetStyle()
                                Case -1411237968
                                    ' This whole style replaces the inactive header accent derived
                                    ' from the row style by the track rows normal entry. A later
                                    ' such entry overwrites it again.
                                    SkinColors.TrackList.Headers.Inactive = state.reader.GetStyle()
                                    ' The hover colour is copied once here; a later inactive
                                    ' header entry replaces both this copy and its source.
                                    SkinColors.HeaderHighlight.HoverColor = SkinColors.TrackList.Headers.Inactive.AccentColor
                                Case -506063707
                                    SkinColors.AlbumList.Headers.Inactive = state.reader.GetStyle()
                                Case -721288760
                                    SkinColors.AlbumList.Group = state.reader.GetStyle()
                                Case -199112162
                                    SkinColors.ArtistList.Group = state.reader.GetStyle()
                                Case -290716017
                                    SkinColors.AlbumList.SubGroup = state.reader.GetStyle()
                                Case -1259126368
                                    SkinColors.ArtistList.SubGroup = state.reader.GetStyle()
                                Case -196175835
                                    SkinColors.ArtistList.Summary = state.reader.GetStyle()
                                Case -2005627322
                                    SkinColors.AlbumList.Focus = state.reader.GetStyle()
                                Case -1044803725
                                    SkinColors.ArtistList.TextColor = state.reader.GetColor(ColorRole.Text)
                                Case -1114122467
                                    SkinColors.TrackList.DimTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -1610230520
                                    SkinColors.AlbumList.DimTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -848385286
                                    SkinColors.ArtistList.DimTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -887428703
                                    SkinColors.AlbumList.PlayingTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -1649045678
                                    SkinColors.TrackList.SelectedTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -1681359987
                                    SkinColors.AlbumList.SelectedTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -1108058155
                                    SkinColors.TrackList.GroupTextColor = state.reader.GetColor(ColorRole.Text)
                                Case -194931118
                                    SkinColors.ArtistList.Scroll = state.reader.GetStyle()
                                Case -2013002087
                                    SkinColors.ArtistList.Thumb = state.reader.GetStyle()
                                Case -1639398018
                                    SkinColors.AlbumList.Footer = state.reader.GetStyle()
                                Case -1681939371
                                    SkinColors.ArtistList.Empty = state.reader.GetStyle()
                                Case -1867227837
                                    SkinColors.ArtistList.Footer = state.reader.GetStyle()
                                Case -1421301485
                                    SkinColors.InfoStyle = state.reader.GetStyle()
                                Case -1675847867
                                    SkinColors.InfoLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -1381143577
                                    SkinColors.MiniList.Rows.Normal = state.reader.GetStyle()
                                Case -260275644
                                    SkinColors.MiniList.Rows.Hover = state.reader.GetStyle()
                                Case -239257401
                                    SkinColors.MiniList.Rows.Selected = state.reader.GetStyle()
                                Case -1426442478
                                    SkinColors.MiniList.Selection = state.reader.GetStyle()
                                Case -847967233
                                    SkinColors.MiniList.GridColor = state.reader.GetColor(ColorRole.Line)
                                Case -1803252612
                                    SkinColors.QueueList.Rows.Normal = state.reader.GetStyle()
                                Case -1615659751
                                    SkinColors.QueueList.Rows.Hover = state.reader.GetStyle()
                                Case -1079896348
                                    SkinColors.QueueList.Rows.Selected = state.reader.GetStyle()
                                Case -612228456
                                    SkinColors.Dialog = state.reader.GetStyle()
                                Case -1897078859
                                    SkinColors.PopupPanel.Content.Normal = state.reader.GetStyle()
                                Case -384270569
                                    SkinColors.PopupPanel.Content.Hover = state.reader.GetStyle()
                                Case -1067224421
                                    SkinColors.PopupPanel.Content.Selected = state.reader.GetStyle()
                                Case -1349464001
                                    SkinColors.PopupPanel.Content.Inactive = state.reader.GetStyle()
                                Case -760204005
                                    SkinColors.DetailList.Rows.Hover = state.reader.GetStyle()
                                Case -1061050519
                                    SkinColors.DetailList.Playing = state.reader.GetStyle()
                                Case -1301580597
                                    SkinColors.DetailList.Scroll = state.reader.GetStyle()
                                Case -699304144
                                    SkinColors.DetailList.Thumb = state.reader.GetStyle()
                                Case -1162046685
                                    SkinColors.DetailList.Empty = state.reader.GetStyle()
                                Case -1737676896
                                    SkinColors.DetailList.Footer = state.reader.GetStyle()
                                Case -2076578551
                                    SkinColors.Equalizer.LineColor = state.reader.GetStyle().BorderColor
                                Case -1990285113
                                    SkinColors.Notification = state.reader.GetStyle()
                                Case -1007929052
                                    SkinColors.BorderLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -1024410791
                                    SkinColors.Progress = state.reader.GetStyle()
                                Case -1513889965
                                    SkinColors.ProgressBar.Selected = state.reader.GetStyle()
                                Case -540439367
                                    SkinColors.VolumeStyle = state.reader.GetStyle()
                                Case -1027834157
                                    SkinColors.Player.Background = state.reader.GetStyle()
                                Case -1836726102
                                    SkinColors.Player.Seekbar = state.reader.GetStyle()
                                Case -1866059670
                                    SkinColors.Player.SeekbarFill = state.reader.GetStyle()
                                Case -1062985301
                                    SkinColors.Player.TimeLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -1382727689
                                    SkinColors.Player.Shuffle.Selected = state.reader.GetStyle()
                                Case -195782889
                                    SkinColors.Player.Shuffle.Inactive = state.reader.GetStyle()
                                Case -25428014
                                    SkinColors.Player.Shuffle.Hover = state.reader.GetStyle()
                                Case -86879092
                                    SkinColors.Player.Repeat.Normal = state.reader.GetStyle()
                                Case -767648334
                                    SkinColors.Player.Repeat.Hover = state.reader.GetStyle()
                                Case -1569109829
                                    SkinColors.Player.NextButton.Inactive = state.reader.GetStyle()
                                Case -1081090488
                                    SkinColors.Player.PlayButton.Normal = state.reader.GetStyle()
                                Case -440465061
                                    SkinColors.Player.StopButton.Normal = state.reader.GetStyle()
                                Case -489636158
                                    SkinColors.Player.TrackInfo = state.reader.GetStyle()
                                Case -50628638
                                    SkinColors.Player.VolumeButton.Selected = state.reader.GetStyle()
                                Case 9498840
                                    SkinColors.Player.VolumeFill = state.reader.GetStyle()
                                Case -545742922
                                    SkinColors.Player.Equalizer.Hover = state.reader.GetStyle()
                                Case -996507976
                                    ' OptionD is set before the read, so a failing read still sets
                                    ' it.
                                    OptionD = True
                                    SkinColors.Player.Prev.Normal = state.reader.GetStyle()
                                Case -571560010
                                    SkinColors.Player.Pause.Hover = state.reader.GetStyle()
                                Case -542863183
                                    SkinColors.Player.Artwork = state.reader.GetStyle()
                                    ' The artwork back colour is replaced by the style's gradient
                                    ' end colour.
                                    SkinColors.Player.Artwork.BackColor = SkinColors.Player.Artwork.GradientEndColor
                                Case -2127997214
                                    SkinColors.Player.Love.Inactive = state.reader.GetStyle()
                                Case -120522550
                                    SkinColors.Player.Ban.Selected = state.reader.GetStyle()
                                Case -600425757
                                    SkinColors.Player.Tabs.States.Inactive = state.reader.GetStyle()
                                Case -2062922338
                                    ' Normal, hover and selected indicator accents are separate
                                    ' entries, each touching only the accent colour of its own
                                    ' state.
                                    SkinColors.Player.Indicators.Normal.AccentColor = state.reader.GetColor(ColorRole.Line)
                                Case -479654425
                                    SkinColors.Player.Indicators.Selected.AccentColor = state.reader.GetColor(ColorRole.Line)
                                Case -1382221362
                                    SkinColors.Player.IndicatorLineColor = state.reader.GetColor(ColorRole.Line)
                                Case -173730665
                                    SkinColors.Player.GlowColor = state.reader.GetColor(ColorRole.Line)
                                Case -1847359846
                                    SkinColors.Player.Marker = state.reader.GetStyle()
                                Case -382938980
                                    SkinColors.Player.MarkerText = state.reader.GetStyle()
                                Case -184098480
                                    SkinColors.Player.WaveformColor = state.reader.GetColor(ColorRole.Line)
                                Case -449191477
                                    SkinColors.FrameColor = state.reader.GetColor(ColorRole.Line)
                                Case -1007322167
                                    SkinColors.Frame = state.reader.GetStyle()
                                Case -239349135
                                    SkinColors.CaptionButtons.Normal = state.reader.GetStyle()
                                Case -200251816
                                    SkinColors.CaptionButtons.Selected = state.reader.GetStyle()
                                Case -616058258
                                    SkinColors.CloseButton.Normal = state.reader.GetStyle()
                                Case -408866510
                                    SkinColors.CloseButton.Selected = state.reader.GetStyle()
                                Case -1073094901
                                    SkinColors.TitleBarInactive.Start = state.reader.GetStyle()
                                Case -1324833660
                                    SkinColors.TitleBarInactive.End = state.reader.GetStyle()
                                Case -939614623
                                    SkinColors.Pens.Grid = state.reader.GetColor(ColorRole.Line)
                                Case -653737108
                                    ' The focus back colour is read with the text role, while its
                                    ' accent uses the line role and its border comes from a full
                                    ' style.
                                    SkinColors.Pens.Focus.BackColor = state.reader.GetColor(ColorRole.Text)
                                Case -529536699
                                    SkinColors.Pens.Focus.BorderColor = state.reader.GetStyle().BorderColor
                                Case -289653438
                                    ' Pens.Accent is set by two entries, the back colour here and
                                    ' the border colour below. Each leaves the other untouched.
                                    SkinColors.Pens.Accent.BackColor = state.reader.GetColor(ColorRole.Text)
                                Case -1697670355
                                    SkinColors.Pens.Accent.BorderColor = state.reader.GetStyle().BorderColor
                                Case -467868514
                                    SkinColors.Pens.Header = state.reader.GetStyle()
                                Case -545041604
                                    DisplayConfig.ShowSeparators = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -1378515669
                                    DisplayConfig.AlignCenter = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -409100426
                                    DisplayConfig.ShowArtworkBorder = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -172602383
                                    DisplayConfig.MonoIcons = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -1596606766
                                    ' UseTheme is set to True or False only; this entry never
                                    ' yields TriState.UseDefault.
                                    DisplayConfig.UseTheme = If(String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0, TriState.True, TriState.False)
                                Case -893625074
                                    DisplayConfig.UseAccent = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -1627406921
                                    Integer.TryParse(state.reader.ReadText(), DisplayConfig.PanelSpacing)
                                    ' The spacing is scaled by DisplayScale.ScaleFactor and
                                    ' rounded by CInt, halves to even. At 1.5, 4 gives 6 and 3
                                    ' gives 4.
                                    DisplayConfig.PanelSpacing = CInt(DisplayConfig.PanelSpacing * DisplayScale.ScaleFactor)
                                Case -251487655
                                    ' Same two steps as the left margin: invoke, then copy the
                                    ' shared _value.
                                    resolveIndex.Invoke()
                                    DisplayConfig.Margins.Right = setting._value
                                Case -1865682527
                                    resolveIndex.Invoke()
                                    DisplayConfig.Margins.Top = setting._value
                                Case -612324223
                                    resolveIndex.Invoke()
                                    DisplayConfig.Margins.Bottom = setting._value
                                Case -587939584
                                    DisplayConfig.CompactHeader = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -2083474937
                                    DisplayConfig.FlatButtons = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -2130116261
                                    ' AndAlso stops at the first False, so the range test runs
                                    ' only when TryParse has succeeded, and a value of 0 or below
                                    ' is refused before the upper bound is checked.
                                    Dim dimLevel As Double
                                    ' Only a level above 0 and at most 0.2 is accepted. It is
                                    ' parsed with AppEnvironment.NumberFormat rather than the
                                    ' thread culture. The level becomes the alpha of a black
                                    ' overlay: 0.2 gives 51 and 0.04 gives 10. Text out of range
                                    ' or unparsable leaves DimColor and DimBrush as they were.
                                    If Double.TryParse(state.reader.ReadText(), System.Globalization.NumberStyles.Number, AppEnvironment.NumberFormat, dimLevel) AndAlso dimLevel > 0 AndAlso dimLevel <= 0.2 Then
                                        DisplayConfig.DimColor = Color.FromArgb(CInt(dimLevel * 255), Color.Black)
                                        ' A new brush is made from the new colour each time, so
                                        ' DimBrush and DimColor always match after a valid entry.
                                        DisplayConfig.DimBrush = New SolidBrush(DisplayConfig.DimColor)
                                    End If
                                Case -2073095880
                                    Integer.TryParse(state.reader.ReadText(), DisplayConfig.TabHeight)
                                    ' TabHeight goes through DisplayScale.ScaleValue, so a failed
                                    ' parse hands it 0. TabSpacing below is not scaled.
                                    DisplayConfig.TabHeight = DisplayScale.ScaleValue(DisplayConfig.TabHeight)
                                Case -1939205832
                                    ' Tab spacing is used as parsed, without display scaling.
                                    Integer.TryParse(state.reader.ReadText(), DisplayConfig.TabSpacing)
                                Case -171003702
                                    ' The font name is taken as read, empty text included.
                                    DisplayConfig.FontName = state.reader.ReadText()
                                Case -1261775554
                                    ' ShowBorders follows the value, but BordersActive is only
                                    ' switched on, never off.
                                    DisplayConfig.ShowBorders = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                    If DisplayConfig.ShowBorders Then
                                        Settings.SkinSettings.BordersActive = True
                                    End If
                                Case -1284426404
                                    DisplayConfig.BoldHeaders = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -1608605663
                                    SkinColors.SplitterColor = state.reader.GetStyle().BorderColor
                                Case -1944834110
                                    DisplayConfig.HideCaption = String.Compare(state.reader.ReadText(), "true", StringComparison.OrdinalIgnoreCase) = 0
                                Case -663114390
                                    IconResources.CheckTickSmallIcon = state.reader.ReadScaledImage()
                                Case -766100460
                                    IconResources.CheckUnknownIcon = state.reader.ReadScaledImage()
                                Case -1012326748
                                    IconResources.CheckTickIcon = state.reader.ReadScaledImage()
                                Case -888402318
                                    IconResources.ArtistIconSmall = state.reader.ReadImage()
                                Case -1198544280
                                    IconResources.AlbumIconSmall = state.reader.ReadImage()
                                Case -1744040843
                                    ' IsCompactLayout is set before the old image is disposed and
                                    ' the new one read, so it holds even if the read fails.
                                    IconResources.IsCompactLayout = True
                                    IconResources.ArtistIconLarge.Dispose()
                                    IconResources.ArtistIconLarge = state.reader.ReadImage()
                                Case -1330068321
                                    ' As with the large artist icon, the old icon is disposed
                                    ' before the new one is read.
                                    IconResources.PdfIcon.Dispose()
                                    IconResources.PdfIcon = state.reader.ReadScaledImage()
                                Case -26496748
                                    IconResources.RssFeedIcon.Dispose()
                                    IconResources.RssFeedIcon = state.reader.ReadImage()
                                Case -1891350560
                                    IconResources.LastFmLoveOverlay = state.reader.ReadScaledImage()
                                Case -1740007276
                                    IconResources.LastFmLoveOverlayBase = state.reader.ReadScaledImage()
                                Case -469620263
                                    IconResources.LastFmNotLoveAlias = state.reader.ReadScaledImage()
                                    ' IsDarkLayout is set only after the read returns.
                                    IconResources.IsDarkLayout = True
                                Case -19789542
                                    IconResources.MiniPlayerLastFmLoveIcon = state.reader.ReadScaledImage()
                                Case -535312797
                                    IconResources.SpareBitmapVc = state.reader.ReadScaledImage()
                                Case -1843638382
                                    IconResources.MiniPlayerLastFmNotLoveIcon = state.reader.ReadScaledImage()
                                    ' IsMiniPlayerReady is set only after this icon is read.
                                    IconResources.IsMiniPlayerReady = True
                                Case -1619180584
                                    IconResources.BookmarkIcons(0) = state.reader.ReadTintedImage()
                                Case -1204589671
                                    IconResources.PodcastsIcons(0) = state.reader.ReadTintedImage()
                                Case -1708333759
                                    IconResources.RadioIcons(0) = state.reader.ReadTintedImage()
                                Case -662801112
                                    IconResources.AudioBooksIcons(0) = state.reader.ReadTintedImage()
                                Case -1675569859
                                    IconResources.VideoIcons(0) = state.reader.ReadTintedImage()
                                Case -1876544697
                                    ' _hasExplorerIcons is set before the read, so a failing read
                                    ' still sets it.
                                    _hasExplorerIcons = True
                                    IconResources.MusicExplorerIcons(0) = state.reader.ReadTintedImage()
                                ' Either id sets the same icon slot, and whichever comes later in
                                ' the file wins.
                                Case -626377651, -227740274
                                    IconResources.PlaylistNowPlayingIcons(0) = state.reader.ReadTintedImage()
                                Case -1108012255
                                    ' _hasPlaylistIcons is set before the read, so a failing read
                                    ' still sets it.
                                    _hasPlaylistIcons = True
                                    IconResources.PlaylistStandardIcons(0) = state.reader.ReadTintedImage()
                                Case -721226683
                                    IconResources.PlaylistSmartIcons(0) = state.reader.ReadTintedImage()
                                Case -1990086960
                                    IconResources.PlaylistMixerIcons(0) = state.reader.ReadTintedImage()
                                Case -1435750127
                                    IconResources.PlaylistDirectoryIcons(0) = state.reader.ReadTintedImage()
                                Case -1915061455
                                    IconResources.UpcomingReleasesIcons(0) = state.reader.ReadTintedImage()
                                Case -374887856
                                    IconResources.SearchIcon.Dispose()
                                    IconResources.SearchIcon = state.reader.ReadScaledImage()
                                Case -237214851
                                    IconResources.StorageDeviceIcon = state.reader.ReadTintedImage()
                                Case -35729519
                                    IconResources.StorageCdDriveIcon = state.reader.ReadTintedImage()
                                Case -1471865213
                                    IconResources.SpareBitmapQy = state.reader.ReadTintedImage()
                                Case -358851549
                                    IconResources.SpareBitmapQz = state.reader.ReadTintedImage()
                                Case -670367035
                                    IconResources.SpareBitmapTj = state.reader.ReadTintedImage()
                                Case -933019973
                                    IconResources.EditIcon.Dispose()
                                    IconResources.EditIcon = state.reader.ReadScaledImage()
                                Case -1404040789
                                    IconResources.ShuffleButtonIcons(0) = state.reader.ReadScaledImage()
                                Case -1525747304
                                    IconResources.RepeatOneButtonIcons(0) = state.reader.ReadScaledImage()
                                Case -17022367, 1245982853
                                    IconResources.UploadButtonIcons(0).Dispose()
                                    IconResources.UploadButtonIcons(0) = state.reader.ReadTintedImage()
                                Case -1271236361
                                    IconResources.DownloadButtonIcons(0).Dispose()
                                    IconResources.DownloadButtonIcons(0) = state.reader.ReadTintedImage()
                                Case -675157424
                                    IconResources.SearchMenuButtonIcons(0) = state.reader.ReadTintedImage()
                                Case -1563468785
                                    ' The flag is set before the read, so it is True even if
                                    ' reading the icon throws.
                                    IconResources.HasPlayingAlertPausedIcon = True
                                    IconResources.PlayingAlertPausedIcon = state.reader.ReadTintedImage()
                                Case -80998934
                                    IconResources.PlayingAlertIconMirrored = state.reader.ReadTintedImage()
                                Case -1109892849
                                    IconResources.ExternalWebsiteIcon = state.reader.ReadTintedImage()
                                Case -606182759
                                    IconResources.SpareIconsQc(1) = state.reader.ReadScaledImage()
                                Case -1381325189
                                    IconResources.SpareBitmapQe = state.reader.ReadTintedImage()
                                Case -177116258, 1289881645
                                    IconResources.RestoreButtonImage = state.reader.ReadScaledImage()
                                Case -729753283, 124180797
                                    IconResources.HelpButtonImage = state.reader.ReadScaledImage()
                                Case -838161554, -634344594
                                    IconResources.MaximiseButtonImage = state.reader.ReadScaledImage()
                                Case -304662585, -100845625
                                    IconResources.CloseButtonImage = state.reader.ReadScaledImage()
                                Case -1035803836, -664788095
                                    IconResources.FullScreenButtonImage = state.reader.ReadScaledImage()
                            End Select
                        Catch ex As Exception
                            ' elementId lives outside the loop. If ReadPanelId throws, the id
                            ' logged is the one from the previous element, or 0 on the first.
                            ' Steps of a case that ran before a throw stay applied, and reading
                            ' goes on with the next entry.
                            ErrorLog.LogWithTimestamp("Unable to load element: " & elementId & " - " & ex.Message)
                        End Try
                    ElseIf String.Compare(state.reader.ElementName, "variables", StringComparison.Ordinal) = 0 Then
                        ' A variables entry only loads colour names; nothing else is applied for
                        ' it.
                        state.reader.LoadColorNames()
                    ElseIf String.Compare(state.reader.ElementName, "layout", StringComparison.Ordinal) = 0 Then
                        ' ReadSkinPanel builds a ButtonImages from the current entry. Its Kind
                        ' picks both the slot it is stored in and which of the special branches
                        ' below runs.
                        Dim panel As ButtonImages = state.reader.ReadSkinPanel()

                        ' A layout entry is read outside any catch. If ReadSkinPanel fails, or a
                        ' Kind is past the end of panels, the method exits through the Finally.
                        ' The rest of the file, the button states after the loop and BaseOffset
                        ' are then all skipped.
                        If panel.Kind <> ControlId.None AndAlso panel.Kind <> ControlId.Ignore Then
                            ' The panel goes to the slot numbered by its Kind. A later layout
                            ' entry of the same Kind replaces it, and None and Ignore are never
                            ' stored.
                            panels(CInt(panel.Kind)) = panel
                        End If

                        ' Kind 0 marks the skin as custom and copies its animation flag into slot
                        ' 0 of the current array. In compact mode that slot is WaveBarElements(0).
                        If panel.Kind = 0 Then
                            ' _isCustomSkin is only ever set to True in this method. A later file
                            ' without a Kind 0 panel leaves it True.
                            _isCustomSkin = True
                            panels(0)._isAnimated = panel._isAnimated

                            ' Only an animated Kind 0 panel updates HoverTabIndex and
                            ' AnimationState. A static one leaves both as they were.
                            If panel._isAnimated Then
                                ' An animated panel must have at least one scaled frame.
                                ' HoverTabIndex takes its height as read, and AnimationState takes
                                ' the same height after ScaleValue.
                                HoverTabIndex = panel._scaledFrames(0)(0).Height
                                ' AnimationState is the scaled form of the same height.
                                ' HoverTabIndex keeps the unscaled value read from the frame.
                                AnimationState = DisplayScale.ScaleValue(HoverTabIndex)
                            End If
                        ElseIf panel.Kind = ControlId.VolumeSlidebar Then
                            ' A volume slidebar also yields a VolumeButton panel in slot 7, built
                            ' from its first two regions, so the slidebar must carry at least two.
                            ' Its frames come from frame set 1 when there are at least two sets.
                            ' Otherwise they come from a three-slot array whose entries are all
                            ' Nothing.
                            Dim regions As ChannelState() = New ChannelState(1) {}
                            regions(0) = panel._regions(0)
                            regions(1) = panel._regions(1)
                            Dim frames As Bitmap() = Nothing

                            ' GetFrameCount counts frame sets. GetFrame(1) yields the whole set at
                            ' index 1, which becomes the only frame set of the new VolumeButton
                            ' panel.
                            If panel.GetFrameCount() >= 2 Then
                                frames = panel.GetFrame(1)
                            Else
                                ' An upper bound of 2 gives three slots, all Nothing.
                                frames = New Bitmap(2) {}
                            End If

                            ' The slidebar itself stays in its own slot from the store above. This
                            ' call fills slot 7 of the current array, replacing whatever panel was
                            ' there.
                            panels(7) = New ButtonImages(ControlId.VolumeButton, regions, New Bitmap()() {frames}, panel.SecondaryKind, panel._isFrozen, 0, 0, False, False)
                        ElseIf panel.Kind = ControlId.ShuffleButton AndAlso panel.GetFrameCount() = 3 Then
                            ' _hasMissingParts is set only for a shuffle button with exactly three
                            ' frame sets. Any other count leaves it as it was, and this method
                            ' never clears it.
                            _hasMissingParts = True
                        End If
                    ElseIf state.reader.ElementName = "root" Then
                        Try
                            dependency = state.reader.GetDependsOn()

                            ' Nothing and empty text both skip the load, and OptionH is still
                            ' reset after the Try.
                            If Not String.IsNullOrEmpty(dependency) Then
                                ' OptionH is True while _loadDependency runs. It is set False
                                ' again after every root entry, whether or not the entry named a
                                ' dependency and whether or not the load threw.
                                OptionH = True
                                ' The dependency name is resolved against the directory of this
                                ' file. A name already ending in .xml or .xmlc, in any case, is
                                ' used as given. Any other name gets .xml appended, so "base"
                                ' becomes "base.xml" while "base.XMLC" is kept as it is.
                                Dim dependencyFile As FilePath2 = TempFiles.ResolveFile(file.GetDirectory(), If(dependency.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) OrElse dependency.EndsWith(".xmlc", StringComparison.OrdinalIgnoreCase), dependency, dependency & ".xml"))
                                ' The delegate runs to completion before the loop reads the next
                                ' entry of this file. Anything it throws is caught below, logged
                                ' with the dependency name, and reading goes on.
                                _loadDependency.Invoke(dependencyFile)
                            End If
                        Catch ex As Exception
                            ' If GetDependsOn itself throws, dependency still holds the value from
                            ' an earlier root entry, or Nothing, which concatenates as empty text.
                            ErrorLog.LogWithTimestamp("Unable to load dependency: " & dependency & " - " & ex.Message)
                        End Try

                        OptionH = False
                    End If
                End While

                ' Button states are taken when this file defines them. They are also taken when
                ' OptionH is False and none have been taken yet. Setting OptionI means a later
                ' file without button states of its own leaves these in place.
                If state.reader.HasButtonStates OrElse (Not OptionH AndAlso Not OptionI) Then
                    ' OptionI stays True after this call, so in later calls only a file with
                    ' button states of its own, or OptionH being False, brings this block back.
                    OptionI = True
                    ' ContentPadding is taken together with the button states, so it changes only
                    ' when this block runs.
                    ContentPadding = state.reader.ContentPadding
                    ' Both slots of each of the three arrays take slot 0 from the reader, so the
                    ' two slots start out equal.
                    ButtonStates(0) = state.reader.ButtonStates(0)
                    ButtonStates(1) = state.reader.ButtonStates(0)
                    ButtonHoverStates(0) = state.reader.ButtonHoverStates(0)
                    ButtonHoverStates(1) = state.reader.ButtonHoverStates(0)
                    ButtonPressedStates(0) = state.reader.ButtonPressedStates(0)
                    ButtonPressedStates(1) = state.reader.ButtonPressedStates(0)
                End If
            Finally
                ' Disposal runs both on success and when an exception escapes from a layout entry.
                If state.reader IsNot Nothing Then
                    ' The reader is disposed through its IDisposable interface. The Nothing check
                    ' guards against state.reader having been cleared.
                    DirectCast(state.reader, IDisposable).Dispose()
                End If
            End Try

            ' After a compact entry, panels may point at WaveBarElements. BaseOffset is always
            ' taken from LayoutPanels.
            panels = LayoutPanels

            If panels(0) IsNot Nothing Then
                ' BaseOffset is the height of the first bitmap of frame set 0. When slot 0 is
                ' empty it keeps its earlier value.
                BaseOffset = panels(0).GetFrame(0)(0).Height
            End If

        End Sub

#End Region

    End Class

#End Region

End Class
