' Reads one skin file node by node and writes what it finds into the shared theme state. Element
' nodes set colours, settings or images, chosen by their numeric element id; variables nodes go to
' the reader, layout nodes become SkinElement entries, and a root node can load a dependency file
' first. LoadFileXml builds one OptionsClosure and points its LoadDependency back at that same
' instance's Load, so a dependency is read by a nested call into the same Colors, Settings and
' ImageGallery state and the same read flags. A later entry for the same target replaces an
' earlier one, and several entries copy or derive from values read so far, so the order of entries
' matters. Once the whole chain has loaded, the read flags go to Skin and the theme colour is
' copied to the search box.
Namespace Settings
  Partial Friend Class CurrentTheme

#Region "Theme Loading"
    Partial Friend NotInheritable Class OptionsClosure
      ''' <summary>
      ''' Load reads one skin file from start to end. It is re-entered through LoadDependency when
      ''' the file names a dependency, so one call can contain a full nested Load of another file.
      ''' Both calls write to the same fields of this closure and to the shared Colors, Settings and
      ''' ImageGallery. Failures inside element entries and in the dependency load are logged and
      ''' skipped, so a partly broken skin still applies whatever it can.
      ''' </summary>
      Friend Sub Load(ByVal skinUrl As Url)
        ' Both scopes start as Nothing and are then replaced by new closures built from them.
        ' readerScope holds this call's SkinReader, and paddingScope reads sizes through it.
        Dim readerScope As ReaderClosure = Nothing
        Dim paddingScope As SizeClosure = Nothing
        ' elementId is declared outside the Try so the Catch can name the failing element in the
        ' log. If GetElement itself throws, it still holds the id of the previous element entry,
        ' or 0 before the first one.
        Dim elementId As Integer
        ' Declared outside the Try for the same reason as elementId: the dependency log message
        ' shows the name that failed to load.
        Dim dependsOn As String = Nothing
        ' Layout elements whose Id is None are collected here rather than stored in a numbered
        ' slot of a layout array.
        Dim unnamedElements As New List(Of SkinElement)
        readerScope = New ReaderClosure(readerScope)
        ' Each Load creates its own SkinReader instance for its own URL, so a nested dependency
        ' load reads its file with a separate reader.
        readerScope.SkinReaderInstance = New SkinReader(skinUrl)
        ' The Using block disposes this reader when the loop ends or when an exception escapes it.
        ' Such an exception can come from a layout or variables node, because those branches have
        ' no Try of their own.
        Using readerScope.SkinReaderInstance
          paddingScope = New SizeClosure(paddingScope)
          ' paddingScope reads through this same reader, so the padding delegate always reads the
          ' node the loop is currently on.
          paddingScope.ReaderScope = readerScope
          ' One delegate serves all four frame padding cases. Each case reads paddingScope.SizeValue
          ' straight after its own Invoke.
          Dim readPadding As New MethodInvoker(AddressOf paddingScope.ReadScaledSize)
          ' Read the File
          Do While readerScope.SkinReaderInstance.Read()
            ' Populate the ControlElements Collection
            Dim targetElements() As SkinElement
            ' The layout target is chosen again for every node. Layout entries go to
            ' waveBarElements only while the reader reports a wave bar layout as active, and to
            ' ControlElements otherwise.
            If Not readerScope.SkinReaderInstance.WaveBarLayoutActive Then
              targetElements = ControlElements
            Else
              targetElements = waveBarElements
              ' This method only ever sets customSkinWaveBarAvailable to True. Once any node is
              ' read inside a wave bar layout, it stays True for the rest of the chain, including
              ' later files.
              customSkinWaveBarAvailable = True
            End If
            ' Node names are compared ordinally, so matching is case-sensitive. A node named
            ' Element with a capital E matches none of the branches and is skipped.
            If String.Compare(readerScope.SkinReaderInstance.Name, "element", StringComparison.Ordinal) = 0 Then
              ' Each element entry has its own Try, so an entry that throws is logged and the loop
              ' moves on to the next node. Any assignments the case made before the throw stay in
              ' place.
              Try
                ' GetElement returns the numeric id that picks the case below. An id with no
                ' matching case is passed over without effect.
                elementId = readerScope.SkinReaderInstance.GetElement()
                Select Case elementId
                  '? title bars
                  Case 642361635
                    ' The title bar and window background entries take a single colour from the
                    ' entry's bg attribute, not a full colour element.
                    Colors.TitlebarActiveForeColor = readerScope.SkinReaderInstance.GetColor("bg")
                  Case -35329384
                    Colors.TitlebarInactiveForeColor = readerScope.SkinReaderInstance.GetColor("bg")
                  Case 42662102
                    Colors.TitlebarOverrideColor = readerScope.SkinReaderInstance.GetColor("bg")
                  Case -35660577
                    Colors.ApplicationBackColor = readerScope.SkinReaderInstance.GetColor("bg")
                  Case -790249177
                    Colors.WindowBackColor = readerScope.SkinReaderInstance.GetColor("bg")

                  '? menu
                  Case -513307714
                    ' Assigning the whole element replaces any ForeColor2 set earlier by the
                    ' separate menu button ForeColor2 entry. That entry therefore only takes
                    ' effect when it comes after this one.
                    Colors.MenuButton = readerScope.SkinReaderInstance.GetColorElement
                  Case -1696672775
                    Colors.MenuButton.ForeColor2 = readerScope.SkinReaderInstance.GetColor("bg")
                  Case -2143113511
                    ' Only the foreground of this entry is kept and the rest of the element is not
                    ' stored. Many cases below keep just one channel in the same way.
                    Colors.MenuIcon = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 415729634
                    Colors.Menubar.MenuItem = readerScope.SkinReaderInstance.GetColorElement
                  Case 1489013162
                    ' InLineMenuItemRead is set before the read, so it stays True even if GetColorElement throws.
                    InLineMenuItemRead = True
                    Colors.InLineMenubar.MenuItem = readerScope.SkinReaderInstance.GetColorElement
                  Case -1233618
                    Colors.MenuBarSeparator = readerScope.SkinReaderInstance.GetColorElement
                  Case -703066027
                    Colors.HeaderBar = readerScope.SkinReaderInstance.GetColorElement
                  Case 698336928
                    Colors.Panel.HeaderControlInCaption.Default = readerScope.SkinReaderInstance.GetColorElement()
                  Case 595647394
                    Colors.Panel.HeaderControlInCaption.Disabled = readerScope.SkinReaderInstance.GetColorElement()
                  Case 495305880
                    Colors.AzBarFg = readerScope.SkinReaderInstance.GetColorElement().ForeColor
                  Case -2092182359
                    Colors.AzBarFg2 = readerScope.SkinReaderInstance.GetColorElement().ForeColor
                  Case 885714077
                    Colors.LibraryFilterTick = readerScope.SkinReaderInstance.GetColorElement().ForeColor

                  '? panels
                  Case 279268961
                    Colors.Panel.Header.Default = readerScope.SkinReaderInstance.GetColorElement()
                  Case -1886022506
                    Colors.Panel.HeaderControl.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1380498375
                    Colors.Panel.HeaderControl.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1259481447
                    Colors.Panel.HeaderButtonOverride.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1510603682
                    Colors.Panel.HeaderButtonOverride.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -9730090
                    Colors.Panel.HeaderButtonOverride.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 598573006
                    Colors.Panel.CommandButtonTextOverride = readerScope.SkinReaderInstance.GetColorElement
                  Case -324380038
                    Colors.Panel.CommandButtonIconOverride = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -1375236156
                    Colors.Panel.CommandButtonInCaptionTextOverride = readerScope.SkinReaderInstance.GetColorElement
                  Case 440065357
                    Colors.Panel.CommandButtonInCaptionIconOverride = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -262466487
                    Colors.Panel.SectionHeader.Default = readerScope.SkinReaderInstance.GetColorElement
                    ' Besides setting the section header, this entry seeds the standalone status
                    ' bar with the same colours and no back colour blending. A standalone status
                    ' bar entry read later replaces this seeded value.
                    Colors.StatusBarStandalone = Colors.Panel.SectionHeader.Default
                    Colors.StatusBarStandalone.BackColorBlendStyle = ColorBlendStyle.None
                  Case 1128738468
                    Colors.Panel.BarHeader.Default = readerScope.SkinReaderInstance.GetColorElement()
                  Case 1269634871
                    Colors.Panel.SectionHeaderBorder2 = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 1509358731
                    Colors.HeaderTabButton = readerScope.SkinReaderInstance.GetColorElement
                  Case -214584038
                    Colors.Panel.TabSelector.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1525478667
                    Colors.Panel.TabSelector.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1951105063
                    Colors.Panel.TabSelector.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 2135659483
                    Colors.Panel.NowPlayingTabSelector.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1769348927
                    Colors.Panel.NowPlayingTabSelector.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 88725398
                    Colors.Panel.NowPlayingTabSelector.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -81170906
                    Colors.Panel.NowPlayingSectionHeader = readerScope.SkinReaderInstance.GetColorElement
                  Case -1127744885
                    ' The panel body default is also what the second content group's row switch
                    ' copies, so that switch only sees this value if it comes after this entry.
                    Colors.Panel.Body.Default = readerScope.SkinReaderInstance.GetColorElement
                    ' A dark panel body gets a fixed grey disabled foreground. GetBrightness
                    ' returns HSL lightness from 0 to 1. A back colour of RGB(30, 30, 30) gives
                    ' about 0.12, so the disabled text becomes RGB(100, 100, 100). RGB(200, 200,
                    ' 200) gives about 0.78 and leaves the disabled text as it was.
                    If Colors.Panel.Body.Default.BackColor.GetBrightness() < 0.25 Then
                      Colors.Panel.Body.Disabled.ForeColor = Color.FromArgb(100, 100, 100)
                    End If
                  Case 2117206110
                    Colors.Panel.Body.Highlight = readerScope.SkinReaderInstance.GetColorElement
                    ' The not-loved icon's secondary colour follows the highlight back colour. If
                    ' a not-loved icon highlight entry comes later, it replaces the whole element,
                    ' including this derived value. If it came earlier, its ForeColor2 is
                    ' overwritten here.
                    Colors.Panel.NotLovedIcon.Highlight.ForeColor2 = ColorElement.GetLowEmphasisColor(Colors.Panel.Body.Highlight.BackColor)
                  Case 1226065674
                    Colors.Panel.Body.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                    ' The lowlight state uses the same rule as the highlight case above: a later
                    ' not-loved icon lowlight entry replaces this derived ForeColor2.
                    Colors.Panel.NotLovedIcon.Lowlight.ForeColor2 = ColorElement.GetLowEmphasisColor(Colors.Panel.Body.Lowlight.BackColor)

                  '? sub panels
                  Case -1321724196
                    ' The sub-panel body colours read here are also the source for the content
                    ' switch entries further down. Those entries copy the values only if they come
                    ' after this one.
                    Colors.Panel.SubPanelBody.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -589868747
                    Colors.Panel.SubPanelBody.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -675187223
                    Colors.Panel.SubPanelBody.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1039396355
                    Colors.Panel.SubPanelHeader.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 857874660
                    Colors.Panel.SubPanelHeaderBorder2 = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 1045201006
                    Colors.Panel.SubPanelScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case 1317175031
                    Colors.Panel.SubPanelScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 610710186
                    Colors.Panel.SubPanelScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1638930408
                    Colors.Panel.SubPanelScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement

                  '? other
                  Case -1508313755
                    Colors.StatusBarControl = readerScope.SkinReaderInstance.GetColorElement
                  Case -1215982061
                    Colors.StatusBarAbovePlayer = readerScope.SkinReaderInstance.GetColorElement
                  Case -1943764915
                    ' Only ForeColor2 changes here, taking the entry's foreground. A full status
                    ' bar above player entry read after this one replaces it.
                    Colors.StatusBarAbovePlayer.ForeColor2 = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 1800360169
                    Colors.StatusBarStandalone = readerScope.SkinReaderInstance.GetColorElement
                  Case 1289952621
                    ' StarRatingRead is set before the read, so it stays True even if GetColorElement throws.
                    ' From then on, content row entries stop overwriting star rating colours.
                    StarRatingRead = True
                    Colors.Panel.StarRating.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -170581859
                    Colors.Panel.StarRating.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 450862885
                    Colors.Panel.StarRating.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 2135563492
                    Colors.Panel.LovedIcon.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 2054594730
                    Colors.Panel.NotLovedIcon.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 2031267230
                    Colors.Panel.NotLovedIcon.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -96905193
                    Colors.Panel.ScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case 1594109793
                    Colors.Panel.ScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -713878242
                    ' A skinned panel slider turns native scroll bars off, the same rule the
                    ' control scroll bar slider entry applies further down.
                    Settings.UseNativeScrollBars = False
                    Colors.Panel.ScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1632485307
                    Colors.Panel.ScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1809528558
                    Colors.SidebarTagEditorHeader = readerScope.SkinReaderInstance.GetColorElement
                  Case 733132960
                    Colors.TagEditorWindowBg = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -839283662
                    Colors.TagEditorMenuLine = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 1717283803
                    Colors.TagEditorFaintLine = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 75126466
                    Colors.RadioAndDj = readerScope.SkinReaderInstance.GetColorElement

                  '? tabs
                  Case 516701667
                    ' Each tab bar area has its own background, tab, separator, border line,
                    ' add-tab and icon mask entries. Separators keep only the back colour of their
                    ' entry and border lines only its border colour.
                    Colors.Tabs.HeaderBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -1559164483
                    Colors.Tabs.HeaderBarPTop.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 1296636228
                    Colors.Tabs.HeaderBarPTopAltBackground = readerScope.SkinReaderInstance.GetColorElement
                  Case -752920251
                    Colors.Tabs.HeaderBarAlt.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 1731383843
                    Colors.Tabs.HeaderBar.Tab.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -450708425
                    Colors.Tabs.HeaderBarPTop.Tab.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1099919823
                    Colors.Tabs.HeaderBar.Tab.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 536562932
                    Colors.Tabs.HeaderBarPTop.Tab.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -236486250
                    Colors.Tabs.HeaderBar.Separator = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 577153019
                    Colors.Tabs.HeaderBarPTop.Separator = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 142512317
                    Colors.Tabs.HeaderBar.BorderLine = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case -701015269
                    Colors.Tabs.HeaderBarPTop.BorderLine = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case 30873937
                    Colors.Tabs.CaptionBar.Tab.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1842170377
                    Colors.Tabs.CaptionBar.Tab.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1340175665
                    Colors.Tabs.CaptionBarPTop.Tab.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1539499056
                    Colors.Tabs.CaptionBarPTop.Tab.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 465234908
                    Colors.Tabs.CaptionBarPTop.Separator = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1359867155
                    Colors.Tabs.CaptionBarPTop.BorderLine = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case -899187593
                    Colors.Tabs.CaptionBarPTop.AddTab = readerScope.SkinReaderInstance.GetColorElement
                  Case 558384255
                    Colors.Tabs.CaptionBarPTop.InactiveTabIconMask = readerScope.SkinReaderInstance.GetColorElement
                  Case -1239719124
                    Colors.Tabs.CaptionBar.Separator = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -735695162
                    Colors.Tabs.CaptionBar.BorderLine = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case -2119136087
                    Colors.Tabs.HeaderBar.AddTab = readerScope.SkinReaderInstance.GetColorElement
                  Case -1031379912
                    Colors.Tabs.CaptionBar.AddTab = readerScope.SkinReaderInstance.GetColorElement
                  Case -1642811719
                    ' A blended caption tab entry marks centred caption tabs as both customised
                    ' and supported. If the centred tab setting entry comes later, it can set
                    ' support back to False. If it came earlier, this entry turns support on
                    ' again.
                    Colors.Tabs.CaptionBarBlended.Tab.Default = readerScope.SkinReaderInstance.GetColorElement
                    Settings.CenteredTabInCaptionBarCustomised = True
                    Settings.CenteredTabInCaptionBarIsSupported = True
                  Case -71452120
                    Colors.Tabs.CaptionBarBlended.Tab.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 247693116
                    Colors.Tabs.CaptionBarBlended.Separator = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 1974748045
                    Colors.Tabs.CaptionBarBlended.BorderLine = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case -1402632345
                    Colors.Tabs.CaptionBarBlended.InactiveTabIconMask = readerScope.SkinReaderInstance.GetColorElement
                  Case -756145285
                    Colors.Tabs.CaptionBarBlended.AddTab = readerScope.SkinReaderInstance.GetColorElement
                  Case -1827842960
                    Colors.Tabs.HeaderBarBlended.Tab.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -380514938
                    Colors.Tabs.HeaderBarBlended.Separator = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1634844733
                    Colors.Tabs.HeaderBarBlended.BorderLine = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case 347458317
                    Colors.Tabs.DropCursor = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1412279471
                    Colors.Tabs.HeaderBar.InactiveTabIconMask = readerScope.SkinReaderInstance.GetColorElement
                  Case 1769644379
                    Colors.Tabs.HeaderBarAlt.InactiveTabIconMask = readerScope.SkinReaderInstance.GetColorElement
                  Case 80888889
                    Colors.Tabs.HeaderBarPTop.InactiveTabIconMask = readerScope.SkinReaderInstance.GetColorElement
                  Case 715084868
                    Colors.Tabs.CaptionBar.InactiveTabIconMask = readerScope.SkinReaderInstance.GetColorElement
                  Case -115417868
                    ' NowPlayingTabsBarRead is set before the read, so it stays True even if the read fails.
                    NowPlayingTabsBarRead = True
                    Colors.NowPlayingTabsBar.HeaderBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 920769191
                    Colors.NowPlayingTabsBar.HeaderBar.Tab.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1466129586
                    Colors.NowPlayingTabsBar.HeaderBar.Tab.Highlight = readerScope.SkinReaderInstance.GetColorElement

                  '? filter panel
                  Case -1656915649
                    ' The filter panel and column browser groups follow the same pattern: a
                    ' header, row states, an alternate row and four scroll bar parts. Each part is
                    ' stored as a full colour element.
                    Colors.FilterPanel.Header.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1815911580
                    Colors.FilterPanel.Row.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -921893860
                    Colors.FilterPanel.Row.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1938430271
                    Colors.FilterPanel.Row.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -2053201074
                    Colors.FilterPanel.AlternateRow.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1681079883
                    Colors.FilterPanel.ScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case 1821947177
                    Colors.FilterPanel.ScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -824402133
                    Colors.FilterPanel.ScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 429494774
                    Colors.FilterPanel.ScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement

                  '? column selector
                  Case -1519282576
                    Colors.ColumnBrowser.Header.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 189489293
                    Colors.ColumnBrowser.Row.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1948885069
                    Colors.ColumnBrowser.Row.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 177032478
                    Colors.ColumnBrowser.Row.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1896141019
                    Colors.ColumnBrowser.AlternateRow.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 431019715
                    Colors.ColumnBrowser.ScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case 921309683
                    Colors.ColumnBrowser.ScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 2133363070
                    Colors.ColumnBrowser.ScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1729465999
                    Colors.ColumnBrowser.ScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -378663287
                    Colors.ColumnBrowser.PictureBorder = readerScope.SkinReaderInstance.GetColorElement.BorderColor

                  '? content
                  Case 1966238215
                    Colors.Content(0).Body.Header.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1502884812
                    Dim rowDefault As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.Content(0).Body.Row.Default = rowDefault
                    ' Row colours only feed the star rating while StarRatingRead is still False. StarRatingRead is set
                    ' by the star rating Default entry, so row entries read before it still derive
                    ' star colours. Star rating Highlight or Lowlight entries read afterwards
                    ' replace what was derived.
                    If Not StarRatingRead Then
                      Colors.Panel.StarRating.Default.ForeColor = ColorElement.GetDimColor(rowDefault.ForeColor)
                      Colors.Panel.StarRating.Default.ForeColor2 = ColorElement.GetLowEmphasisColor(rowDefault.BackColor)
                      Colors.Panel.StarRating.Default.BackColor = rowDefault.BackColor
                    End If
                  Case 1674118020
                    Dim rowHighlight As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.Content(0).Body.Row.Highlight = rowHighlight
                    If Not StarRatingRead Then
                      Colors.Panel.StarRating.Highlight.ForeColor = ColorElement.GetDimColor(rowHighlight.ForeColor)
                      Colors.Panel.StarRating.Highlight.ForeColor2 = ColorElement.GetLowEmphasisColor(rowHighlight.BackColor)
                      Colors.Panel.StarRating.Highlight.BackColor = rowHighlight.BackColor
                    End If
                  Case -121155685
                    ' Disabled rows have no star rating derivation, unlike the default, highlight
                    ' and lowlight row entries around it.
                    Colors.Content(0).Body.Row.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -933729579
                    Dim rowLowlight As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.Content(0).Body.Row.Lowlight = rowLowlight
                    If Not StarRatingRead Then
                      Colors.Panel.StarRating.Lowlight.ForeColor = ColorElement.GetDimColor(rowLowlight.ForeColor)
                      Colors.Panel.StarRating.Lowlight.ForeColor2 = ColorElement.GetLowEmphasisColor(rowLowlight.BackColor)
                      Colors.Panel.StarRating.Lowlight.BackColor = rowLowlight.BackColor
                    End If
                  Case -860042142
                    Colors.Content(0).Body.AlternateRow.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1602301005
                    Colors.Content(0).Body.AlternateRow.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -1496918519
                    Colors.Content(0).GroupingHeader = readerScope.SkinReaderInstance.GetColorElement
                  Case -494806462
                    Dim listSplitter As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    ' A splitter entry gives two back colours to the grouping splitter: BackColor
                    ' becomes the first and BackColor2 the second. The album and artwork splitter
                    ' cases below split their elements in the same way.
                    Colors.Content(0).GroupingSplitterBg1 = listSplitter.BackColor
                    Colors.Content(0).GroupingSplitterBg2 = listSplitter.BackColor2
                  Case -1584337538
                    Colors.Content(0).TrackSeparator = readerScope.SkinReaderInstance.GetColorElement
                  Case -1127583230
                    ' This entry reads nothing from the node. It copies the panel body default and
                    ' disabled colours as they stand at this point, so panel body entries that
                    ' replace those colours afterwards do not change these rows.
                    Colors.Content(1).Body.Row.Default = Colors.Panel.Body.Default
                    Colors.Content(1).Body.Row.Disabled = Colors.Panel.Body.Disabled
                  Case 1466812036
                    Dim albumSplitter As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.Content(1).GroupingSplitterBg1 = albumSplitter.BackColor
                    Colors.Content(1).GroupingSplitterBg2 = albumSplitter.BackColor2
                  Case -1653661610
                    Dim albumSplitterLR As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.Content(1).GroupingSplitterLRBg1 = albumSplitterLR.BackColor
                    Colors.Content(1).GroupingSplitterLRBg2 = albumSplitterLR.BackColor2
                  Case 123320619
                    Colors.Content(1).GroupingSubHeader = readerScope.SkinReaderInstance.GetColorElement
                  Case -2012639032
                    Colors.Content(1).GroupingHeader = readerScope.SkinReaderInstance.GetColorElement
                  Case -1360748974
                    Colors.Content(1).ArtworkText = readerScope.SkinReaderInstance.GetColorElement
                  Case -116253170
                    Colors.Content(1).TrackSeparator = readerScope.SkinReaderInstance.GetColorElement
                  Case 813648509
                    Colors.Content(1).SmallAlbumsSeparatorColors = readerScope.SkinReaderInstance.GetColorElement
                  Case -1406296287
                    Colors.Controls.ArtworkPictureScaler = readerScope.SkinReaderInstance.GetColorElement
                  Case 776855210
                    ' Like the row copy above, this entry reads nothing itself. It points the
                    ' artwork scaler at the player control default and the artwork content rows at
                    ' the sub-panel body colours, using whatever those hold when the entry is
                    ' reached. Artwork scaler or artwork row entries later in the file replace
                    ' these copies.
                    Colors.Controls.ArtworkPictureScaler = Colors.Player.Control.Default
                    Colors.Content(2).Body.Row.Default = Colors.Panel.SubPanelBody.Default
                    Colors.Content(2).Body.Row.Highlight = Colors.Panel.SubPanelBody.Highlight
                    Colors.Content(2).Body.Row.Lowlight = Colors.Panel.SubPanelBody.Lowlight
                  Case -1555306140
                    Dim artworkRow As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.Content(2).Body.Row.Default = artworkRow
                    Colors.Content(2).Body.PictureBorder = artworkRow(0.1)
                  Case -385326472
                    Colors.Content(2).Body.Row.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1380574261
                    Colors.Content(2).Body.Row.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1582843227
                    Dim artworkSplitter As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.Content(2).GroupingSplitterBg1 = artworkSplitter.BackColor
                    Colors.Content(2).GroupingSplitterBg2 = artworkSplitter.BackColor2
                  Case 1105995788
                    Colors.Content(2).GroupingHeader = readerScope.SkinReaderInstance.GetColorElement
                  Case -125919453
                    Colors.Content(2).ArtworkText = readerScope.SkinReaderInstance.GetColorElement
                  Case 2091708299
                    ' Another switch that reads nothing: the fourth content group's rows take the
                    ' sub-panel body default as it stands here.
                    Colors.Content(3).Body.Row.Default = Colors.Panel.SubPanelBody.Default

                  '? expanded panels
                  Case -1571939249
                    Colors.ExpandedPanel.Default = readerScope.SkinReaderInstance.GetColorElement()
                  Case -775128018
                    Colors.ExpandedPanel.Highlight = readerScope.SkinReaderInstance.GetColorElement()
                  Case -1134806270
                    Colors.ExpandedPanel.Lowlight = readerScope.SkinReaderInstance.GetColorElement()
                  Case -2104376273
                    Colors.NowPlayingMainPanel = readerScope.SkinReaderInstance.GetColorElement
                  Case -2067305092
                    ' The value is read and thrown away. The mere presence of this entry turns off
                    ' the now playing main panel adjustment, whatever its text says.
                    readerScope.SkinReaderInstance.ReadString()
                    Colors.NowPlayingMainPanelDisableAdjustment = True

                  '? other scrollbars
                  Case -1908960472
                    ' These three scroll bar groups each take a thumb, a background, and a slider
                    ' default and lowlight as full elements. Unlike the panel and control slider
                    ' entries, their slider entries leave native scroll bars alone.
                    Colors.ArtworkPanelScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case -1623760940
                    Colors.ArtworkPanelScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -1112411523
                    Colors.ArtworkPanelScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 267277811
                    Colors.ArtworkPanelScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -172080681
                    Colors.LeftNavigatorScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case -978127553
                    Colors.LeftNavigatorScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 716884152
                    Colors.LeftNavigatorScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 675810100
                    Colors.LeftNavigatorScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 365902169
                    Colors.TrackInfoPanelScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case 1387973856
                    Colors.TrackInfoPanelScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -876189489
                    Colors.TrackInfoPanelScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 789637187
                    Colors.TrackInfoPanelScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement

                  '? now playing list
                  Case 516422112
                    Colors.NowPlayingList.Header.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 256756962
                    Colors.NowPlayingList.Row.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1799678595
                    Colors.NowPlayingList.Row.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 428625929
                    Colors.NowPlayingList.Row.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 2100672373
                    Colors.NowPlayingList.Row.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1449231045
                    Colors.NowPlayingList.AlternateRow.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -917910196
                    Colors.NowPlayingList.AlternateRow.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 1033188844
                    Colors.NowPlayingList.TrackSeparatorColors = readerScope.SkinReaderInstance.GetColorElement
                  Case -457504728
                    Colors.NowPlayingList.ScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case 2065808632
                    Colors.NowPlayingList.ScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -1510942741
                    Colors.NowPlayingList.ScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -532519995
                    Colors.NowPlayingList.ScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1103898206
                    Colors.NowPlayingTrackInfo = readerScope.SkinReaderInstance.GetColorElement

                  '? now playing large album
                  Case 937209355
                    ' This entry reads nothing from the node. The track info panel takes the whole
                    ' panel colour set as it stands, then uses the sub-panel body as its body.
                    Colors.TrackInfoPanel = Colors.Panel
                    Colors.TrackInfoPanel.Body = Colors.Panel.SubPanelBody
                  Case 534357360
                    Colors.NowPlayingLargeAlbumTrackInfo = readerScope.SkinReaderInstance.GetColorElement

                  '? artwork panel
                  Case 355898194
                    ' The artwork panel uses the same switch: the whole panel set, then the
                    ' sub-panel body as its body.
                    Colors.ArtworkPanel = Colors.Panel
                    Colors.ArtworkPanel.Body = Colors.Panel.SubPanelBody

                  '? lyrics panel
                  Case 1033908931
                    Colors.InputPanel.Default = readerScope.SkinReaderInstance.GetColorElement
                    ' The input panel's disabled state starts equal to its default. No other entry
                    ' in this method sets the disabled state separately.
                    Colors.InputPanel.Disabled = Colors.InputPanel.Default
                  Case -1287843368
                    Colors.InputPanel.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1301889798
                    Colors.InputPanelPrompt = readerScope.SkinReaderInstance.GetColorElement.ForeColor

                  '? toolbar
                  Case 54555353
                    Colors.Toolbar.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 216045803
                    Colors.Toolbar.Body = readerScope.SkinReaderInstance.GetColorElement
                  Case 928297396
                    Colors.Toolbar.TextOverride = readerScope.SkinReaderInstance.GetColorElement.ForeColor

                  '? player
                  Case -1013849876
                    ' The player comes in three styles, Player, PlayerFlat and PlayerTopFlat, and
                    ' each style has its own entry for every part. An entry fills only its own
                    ' style unless its case copies a value on explicitly.
                    Colors.Player.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 641486254
                    Colors.PlayerFlat.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -1466577072
                    Colors.PlayerTopFlat.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 1127544461
                    Colors.Player.DisplayPanel = readerScope.SkinReaderInstance.GetColorElement
                    ' The popup body takes the display panel colours but keeps its own ForeColor2.
                    ' That colour is saved before the copy and put back after it. A now playing
                    ' popup body entry read later replaces the body entirely, ForeColor2 included.
                    Dim popupForeColor2 As Color = Colors.NowPlayingPopup.Body.ForeColor2
                    Colors.NowPlayingPopup.Body = Colors.Player.DisplayPanel
                    Colors.NowPlayingPopup.Body.ForeColor2 = popupForeColor2
                  Case 755135534
                    Colors.PlayerFlat.DisplayPanel = readerScope.SkinReaderInstance.GetColorElement
                  Case 1300540649
                    Colors.PlayerTopFlat.DisplayPanel = readerScope.SkinReaderInstance.GetColorElement
                  Case -1422793762
                    Colors.Player.TrackPosition = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 455978150
                    Colors.PlayerFlat.TrackPosition = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 1505238198
                    Colors.PlayerTopFlat.TrackPosition = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -839381672
                    Colors.Player.Control.Default = readerScope.SkinReaderInstance.GetColorElement
                    ' The player star rating is derived from values as they stand now. The default
                    ' star foreground takes the control back colour. The lowlight foreground takes
                    ' a low-emphasis form of the display panel back colour, so a display panel
                    ' entry read after this one does not change that lowlight. Player star rating
                    ' entries read later replace both.
                    Colors.Player.StarRating.Default.ForeColor = Colors.Player.Control.Default.BackColor
                    Colors.Player.StarRating.Lowlight.ForeColor = ColorElement.GetLowEmphasisColor(Colors.Player.DisplayPanel.BackColor)
                  Case -156633259
                    Colors.PlayerFlat.Control.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1879096233
                    Colors.PlayerTopFlat.Control.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1593417279
                    Colors.Player.Control.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 558150028
                    Colors.PlayerFlat.Control.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 868256088
                    Colors.PlayerTopFlat.Control.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 132708891
                    Colors.Player.Control.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -197033539
                    Colors.PlayerFlat.Control.Highlight = readerScope.SkinReaderInstance.GetColorElement
                    ' Player buttons get borders only when the flat highlight border is not fully
                    ' transparent. A border colour with alpha 0 sets PlayerButtonBorders to False;
                    ' any alpha from 1 to 255 sets it to True.
                    Settings.PlayerButtonBorders = Colors.PlayerFlat.Control.Highlight.BorderColor.A <> 0
                  Case -557446194
                    Colors.PlayerTopFlat.Control.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1758058365
                    Colors.Player.SettingActive = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -811526649
                    Colors.Player.StarRating.Default = readerScope.SkinReaderInstance.GetColorElement
                    ' The separate PlayerStarRating colour mirrors the player star rating
                    ' foreground at the moment this entry is read.
                    Colors.PlayerStarRating.ForeColor = Colors.Player.StarRating.Default.ForeColor
                  Case 1981687998
                    Colors.PlayerFlat.StarRating.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1843223688
                    Colors.PlayerTopFlat.StarRating.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1411237968
                    Colors.Player.StarRating.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                    ' The lowlight foreground is mirrored into PlayerStarRating.ForeColor2,
                    ' matching the default entry above.
                    Colors.PlayerStarRating.ForeColor2 = Colors.Player.StarRating.Lowlight.ForeColor
                  Case -506063707
                    Colors.PlayerFlat.StarRating.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 846742386
                    Colors.PlayerTopFlat.StarRating.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 721501423
                    Colors.PlayerFlat.LoveRating = readerScope.SkinReaderInstance.GetColorElement
                  Case 649985586
                    Colors.PlayerTopFlat.LoveRating = readerScope.SkinReaderInstance.GetColorElement
                  Case -721288760
                    Colors.PlayerFlat.Speaker = readerScope.SkinReaderInstance.GetColorElement
                  Case -199112162
                    Colors.PlayerTopFlat.Speaker = readerScope.SkinReaderInstance.GetColorElement
                  Case -290716017
                    Colors.PlayerFlat.VolumeSlideBar = readerScope.SkinReaderInstance.GetColorElement
                  Case -1259126368
                    Colors.PlayerTopFlat.VolumeSlideBar = readerScope.SkinReaderInstance.GetColorElement
                  Case 40518038
                    Colors.PlayerFlat.VolumeButton = readerScope.SkinReaderInstance.GetColorElement
                  Case -196175835
                    Colors.PlayerTopFlat.VolumeButton = readerScope.SkinReaderInstance.GetColorElement
                  Case 789558653
                    Colors.Player.ProgressBar = readerScope.SkinReaderInstance.GetColorElement
                    ' The sidebar player's progress bar follows the main one. A later sidebar
                    ' progress bar entry overrides it, and the sidebar player base entry copies
                    ' the whole player set again.
                    Colors.SidebarPlayer.ProgressBar = Colors.Player.ProgressBar
                  Case 735796205
                    Dim flatProgress As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    ' The flat progress entry's channels are remapped. Its back colour fills the
                    ' bar, its foreground becomes the bar's BorderColor, and its border colour
                    ' goes to the separate ProgressBarBorder. The top-flat case below remaps in
                    ' the same way.
                    Colors.PlayerFlat.ProgressBar.BackColor = flatProgress.BackColor
                    Colors.PlayerFlat.ProgressBar.BorderColor = flatProgress.ForeColor
                    Colors.PlayerFlat.ProgressBarBorder = flatProgress.BorderColor
                  Case -2005627322
                    Colors.PlayerFlat.ProgressBarMiddle = readerScope.SkinReaderInstance.GetColorElement
                  Case 540612690
                    Dim topFlatProgress As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.PlayerTopFlat.ProgressBar.BackColor = topFlatProgress.BackColor
                    Colors.PlayerTopFlat.ProgressBar.BorderColor = topFlatProgress.ForeColor
                    Colors.PlayerTopFlat.ProgressBarBorder = topFlatProgress.BorderColor
                  Case 158585009
                    Colors.PlayerTopFlat.ProgressBarMiddle = readerScope.SkinReaderInstance.GetColorElement
                  Case 1327017872
                    ' ProgressButtonRead is set before the read, so it stays True even if the read fails.
                    ProgressButtonRead = True
                    Colors.Player.ProgressButton = readerScope.SkinReaderInstance.GetColorElement
                  Case 455466111
                    Colors.PlayerFlat.ProgressButton = readerScope.SkinReaderInstance.GetColorElement
                  Case 1427648525
                    Colors.PlayerTopFlat.ProgressButton = readerScope.SkinReaderInstance.GetColorElement
                  Case 1725314091
                    ' Each spectrum level keeps only the back colour of its entry, with one entry
                    ' per level for each of the three player styles.
                    Colors.Player.SpectrumDefault = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 1049614006
                    Colors.PlayerFlat.SpectrumDefault = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1044803725
                    Colors.PlayerTopFlat.SpectrumDefault = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1114122467
                    Colors.Player.SpectrumDead = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1610230520
                    Colors.PlayerFlat.SpectrumDead = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -848385286
                    Colors.PlayerTopFlat.SpectrumDead = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 1512779771
                    Colors.Player.SpectrumLow = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -887428703
                    Colors.PlayerFlat.SpectrumLow = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 713098800
                    Colors.PlayerTopFlat.SpectrumLow = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1649045678
                    Colors.Player.SpectrumMedium = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1681359987
                    Colors.PlayerFlat.SpectrumMedium = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 110965557
                    Colors.PlayerTopFlat.SpectrumMedium = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1108058155
                    Colors.Player.SpectrumHigh = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 1607027776
                    Colors.PlayerFlat.SpectrumHigh = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 1529689012
                    Colors.PlayerTopFlat.SpectrumHigh = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 2115215608
                    Colors.Wavebar = readerScope.SkinReaderInstance.GetColorElement
                  Case 1284560558
                    Colors.WavebarInner = readerScope.SkinReaderInstance.GetColorElement
                  Case 145809653
                    Colors.PlayerFlat.Wavebar = readerScope.SkinReaderInstance.GetColorElement
                  Case 1051588572
                    Colors.PlayerFlat.WavebarInner = readerScope.SkinReaderInstance.GetColorElement
                  Case -194931118
                    Colors.PlayerTopFlat.Wavebar = readerScope.SkinReaderInstance.GetColorElement
                  Case -2013002087
                    Colors.PlayerTopFlat.WavebarInner = readerScope.SkinReaderInstance.GetColorElement
                  Case 132313168
                    Colors.PlayerFlat.MetroButtonDefault = readerScope.SkinReaderInstance.GetColorElement
                  Case -1639398018
                    Colors.PlayerFlat.MetroButtonHighlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1681939371
                    Colors.PlayerTopFlat.MetroButtonDefault = readerScope.SkinReaderInstance.GetColorElement
                  Case -1867227837
                    Colors.PlayerTopFlat.MetroButtonHighlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1421301485
                    Colors.SpectrumVisualiser = readerScope.SkinReaderInstance.GetColorElement

                  '? sidebar player
                  Case 431369991
                    ' The sidebar player starts as a copy of the player colours as they stand. Its
                    ' progress button foreground is then cleared to Color.Empty, and only after
                    ' that does it take this entry as its background. Any sidebar player entry
                    ' read before this one is overwritten by the copy, so those entries must come
                    ' after it to take effect.
                    Colors.SidebarPlayer = Colors.Player
                    Colors.SidebarPlayer.ProgressButton.ForeColor = Color.Empty
                    Colors.SidebarPlayer.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -1381143577
                    Colors.SidebarPlayer.Control.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -260275644
                    Colors.SidebarPlayer.Control.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -239257401
                    Colors.SidebarPlayer.Control.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1410451005
                    Colors.SidebarPlayer.Speaker = readerScope.SkinReaderInstance.GetColorElement
                  Case -1031812297
                    Colors.SidebarPlayer.VolumeButton = readerScope.SkinReaderInstance.GetColorElement
                  Case -1426442478
                    Colors.SidebarPlayer.ProgressBar = readerScope.SkinReaderInstance.GetColorElement
                  Case 351526093
                    Colors.SidebarPlayer.ProgressButton = readerScope.SkinReaderInstance.GetColorElement
                  Case -847967233
                    Colors.SidebarPlayer.TrackPosition = readerScope.SkinReaderInstance.GetColorElement.ForeColor

                  '? modern mini player
                  Case 46453789
                    Colors.ModernMiniPlayer.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case -1803252612
                    Colors.ModernMiniPlayer.Control.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1615659751
                    Colors.ModernMiniPlayer.Control.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -1079896348
                    Colors.ModernMiniPlayer.Control.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1307774250
                    Colors.ModernMiniPlayer.ProgressBar = readerScope.SkinReaderInstance.GetColorElement
                  Case 1963946163
                    Colors.ModernMiniPlayer.ProgressButton = readerScope.SkinReaderInstance.GetColorElement
                  Case 428881361
                    Colors.ModernMiniPlayer.SpectrumBase = readerScope.SkinReaderInstance.GetColorElement.ForeColor

                  '? compact player
                  Case -612228456
                    Colors.CompactLeftPanel = readerScope.SkinReaderInstance.GetColorElement
                  Case -1897078859
                    Colors.CompactRightPanel.Row.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -384270569
                    Colors.CompactRightPanel.Row.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -1067224421
                    Colors.CompactRightPanel.Row.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1349464001
                    Colors.CompactRightPanel.Row.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1826038738
                    Colors.CompactRightPanel.ScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 669577116
                    Colors.CompactPlayer.Background = readerScope.SkinReaderInstance.GetColorElement
                  Case 341315186
                    Colors.CompactPlayer.Control.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -760204005
                    Colors.CompactPlayer.Control.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 583969005
                    Colors.CompactPlayer.Control.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1065795385
                    Colors.CompactPlayer.Speaker = readerScope.SkinReaderInstance.GetColorElement
                  Case 2072665534
                    Colors.CompactPlayer.ProgressBar = readerScope.SkinReaderInstance.GetColorElement
                  Case -1061050519
                    Colors.CompactPlayer.ProgressButton = readerScope.SkinReaderInstance.GetColorElement
                  Case -1301580597
                    Colors.CompactPlayer.Wavebar = readerScope.SkinReaderInstance.GetColorElement
                  Case -699304144
                    Colors.CompactPlayer.WavebarInner = readerScope.SkinReaderInstance.GetColorElement
                  Case -1162046685
                    Colors.CompactPlayer.MetroButtonDefault = readerScope.SkinReaderInstance.GetColorElement
                  Case -1737676896
                    Colors.CompactPlayer.MetroButtonHighlight = readerScope.SkinReaderInstance.GetColorElement

                  '? notifications
                  Case 1925706246
                    ' This entry replaces the whole popup body, including the ForeColor2 that the
                    ' player display panel entry preserves.
                    Colors.NowPlayingPopup.Body = readerScope.SkinReaderInstance.GetColorElement
                  Case -2076578551
                    Colors.NowPlayingPopup.Border = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case -1990285113
                    Colors.PreferencesPanel = readerScope.SkinReaderInstance.GetColorElement

                  '? volume visualiser
                  Case 1409745715
                    Colors.VolumeVisualiser = readerScope.SkinReaderInstance.GetColorElement
                  Case 836826296
                    Colors.VolumeVisualiserBar = readerScope.SkinReaderInstance.GetColorElement.ForeColor

                  '? music explorer
                  Case -1024410791
                    Colors.MusicExplorerHeader = readerScope.SkinReaderInstance.GetColorElement
                  Case 1193816865
                    Colors.MusicExplorerHeaderBar.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1513889965
                    Colors.MusicExplorerHeaderBar.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1232503143
                    Colors.MusicExplorerHeaderBar.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -540439367
                    Colors.MusicExplorerTopTracks = readerScope.SkinReaderInstance.GetColorElement
                  Case 232466771
                    Colors.FieldSelectorScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement

                  '? controls
                  Case -1027834157
                    Colors.Controls.ListHeader = readerScope.SkinReaderInstance.GetColorElement
                  Case -1836726102
                    Colors.Controls.Counter = readerScope.SkinReaderInstance.GetColorElement
                  Case -1866059670
                    Colors.Controls.SubscriptionCounter = readerScope.SkinReaderInstance.GetColorElement
                  Case 1354829639
                    Colors.Controls.EpisodeNotPlayed = readerScope.SkinReaderInstance.GetColorElement
                  Case -1062985301
                    Colors.Controls.EpisodeDownloadingColor = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 323589230
                    Colors.Controls.TabHeader.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1382727689
                    Colors.Controls.TabHeader.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -195782889
                    Colors.Controls.TabHeader.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -25428014
                    Colors.Controls.TabHeader.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -86879092
                    Colors.Controls.TabPanel.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -767648334
                    Colors.Controls.TabPanel.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 1299922867
                    Colors.Controls.InputControl.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1849223614
                    Colors.Controls.InputControl.Disabled = readerScope.SkinReaderInstance.GetColorElement
                    ' Besides the disabled input colour, the control star rating takes the whole
                    ' input control set as it stands. A control star rating entry read later sets
                    ' its Default on top of that.
                    Colors.Controls.StarRating = Colors.Controls.InputControl
                  Case 1362064448
                    Colors.Controls.InputControl.Modified = readerScope.SkinReaderInstance.GetColorElement
                  Case 1258594140
                    Colors.Controls.InputControl.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 676395226
                    Colors.Controls.InputControl.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 978388434
                    ' ThemeColor is not applied here. LoadFileXml passes it to the search box
                    ' highlight after the whole chain has loaded, so the last such entry read in
                    ' any file decides it.
                    ThemeColor = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case 549790950
                    Colors.Controls.SearchBoxCaptionBar.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -1569109829
                    Colors.Controls.SearchBoxCaptionBar.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1081090488
                    Colors.Controls.SearchBoxHeaderBar.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 551864024
                    Colors.Controls.SearchBoxHeaderBar.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -440465061
                    Colors.Controls.SearchBoxHeaderBarPTop.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1357835021
                    Colors.Controls.SearchBoxHeaderBar.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 873420879
                    Colors.Controls.SearchBoxHeaderBarPTop.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 667879298
                    Colors.Controls.SearchBoxCaptionBar.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -489636158
                    Colors.Controls.SearchBoxSplitter = readerScope.SkinReaderInstance.GetColorElement
                  ' The progress bar container keeps only the back colour of its entry.
                  Case 1824562732
                    Colors.Controls.ProgressBarContainer = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 101213145
                    Colors.Controls.ProgressBar = readerScope.SkinReaderInstance.GetColorElement
                  Case 1946504079
                    Colors.Controls.ProgressBarButton = readerScope.SkinReaderInstance.GetColorElement
                  Case 2025422523
                    Colors.Controls.Button.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1634577882
                    Colors.Controls.Button.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -50628638
                    Colors.Controls.Button.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 9498840
                    Colors.Controls.FindButton = readerScope.SkinReaderInstance.GetColorElement
                  Case 468324086
                    Colors.Controls.TicketsButton = readerScope.SkinReaderInstance.GetColorElement
                  Case 1414196927
                    Colors.Controls.RadioButton.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -545742922
                    Colors.Controls.RadioButton.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 1509018876
                    Colors.Controls.DropdownButton.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 1981572331
                    Colors.Controls.DropdownButton.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 40761378
                    Colors.Controls.DropdownButton.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1109605343
                    Colors.Controls.StarRating.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -996507976
                    ' SliderButtonRead is set before the read, so it stays True even if the read fails.
                    SliderButtonRead = True
                    Colors.Controls.SliderButton.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 391582139
                    Colors.Controls.SliderButton.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case 2072087919
                    Colors.Controls.SliderBar.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -571560010
                    Colors.Controls.SliderBar.Disabled = readerScope.SkinReaderInstance.GetColorElement
                  Case -542863183
                    Colors.Controls.FaintLine = readerScope.SkinReaderInstance.GetColorElement
                    ' The faint line keeps the element but copies BackColor2 into BackColor, so
                    ' the entry's first back colour is not used.
                    Colors.Controls.FaintLine.BackColor = Colors.Controls.FaintLine.BackColor2
                  Case 1312228732
                    Colors.Controls.ArtworkFrame = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case 1058835523
                    Colors.Controls.SystemPreferencesMenu.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case 668395143
                    Colors.Controls.SystemPreferencesMenu.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -2127997214
                    Colors.Controls.SystemPreferencesMenu.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1002234970
                    Colors.Controls.DevicePreferencesMenu.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -120522550
                    Colors.Controls.DevicePreferencesMenu.Highlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 840019125
                    Colors.Controls.DevicePreferencesMenu.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1402194620
                    Colors.Controls.ScrollBar.Thumb = readerScope.SkinReaderInstance.GetColorElement
                  Case 1817408247
                    Colors.Controls.ScrollBar.Background = readerScope.SkinReaderInstance.GetColorElement

                  ' If the skin editor customises a scrollbar slider, that's a good sign that a native scrollbar wouldn't look good as it doesn't respect borders. So disable back to custom rendered scrollbars
                  Case 665396152
                    Settings.UseNativeScrollBars = False
                    Colors.Controls.ScrollBar.Slider.Default = readerScope.SkinReaderInstance.GetColorElement
                  Case -600425757
                    Colors.Controls.ScrollBar.Slider.Lowlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -2062922338
                    Colors.Controls.ArrowsDefaultColor = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -479654425
                    Colors.Controls.ArrowsHighlightColor = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -1382221362
                    Colors.Controls.AlbumThumbColor = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -173730665
                    Colors.Controls.GenreThumbColor = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 1612476165
                    Colors.Controls.PanelArrangementArea = readerScope.SkinReaderInstance.GetColorElement
                  Case -1847359846
                    Colors.Controls.PanelArrangementIconOutline = readerScope.SkinReaderInstance.GetColorElement
                  Case -382938980
                    Colors.Controls.PanelArrangementIconFill = readerScope.SkinReaderInstance.GetColorElement
                  Case 1352959644
                    Colors.Controls.PanelArrangementLargeTickBox = readerScope.SkinReaderInstance.GetColorElement
                  Case 1147780871
                    Colors.Controls.PanelArrangementDropAreaIndicator = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -184098480
                    Colors.Controls.PanelArrangementDropRowIndicator = readerScope.SkinReaderInstance.GetColorElement.ForeColor

                  ' ----- Menu styling --------
                  '? menubar
                  Case 1506082618
                    Colors.Menubar.ParentItemHighlight = readerScope.SkinReaderInstance.GetColorElement
                  Case 1832301390
                    Colors.Menubar.ParentItemPressed = readerScope.SkinReaderInstance.GetColorElement
                  Case -1073094901
                    Colors.InLineMenubar.ParentItemHighlight = readerScope.SkinReaderInstance.GetColorElement
                  Case -1324833660
                    Colors.InLineMenubar.ParentItemPressed = readerScope.SkinReaderInstance.GetColorElement

                  '? menustrip
                  Case 1278778846
                    ' The menu item entry is split into three ToolStrip colours: the border from
                    ' BorderColor, the background from BackColor and the text from ForeColor.
                    Dim menuItem As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.ToolStrip.MenuBorder = menuItem.BorderColor
                    Colors.ToolStrip.MenuItemBackground = menuItem.BackColor
                    Colors.ToolStrip.MenuItemText = menuItem.ForeColor
                  Case 66731100
                    Dim menuItemHighlight As ColorElement = readerScope.SkinReaderInstance.GetColorElement
                    Colors.ToolStrip.MenuItemHighlightBg = menuItemHighlight.BackColor
                    ' The highlight border is only taken when it differs from the highlight back
                    ' colour. When the two are equal, MenuItemHighlightBorder keeps its earlier
                    ' value.
                    If menuItemHighlight.BorderColor <> menuItemHighlight.BackColor Then
                      Colors.ToolStrip.MenuItemHighlightBorder = menuItemHighlight.BorderColor
                    End If
                  Case 217799158
                    Colors.ToolStrip.MenuItemHighlightFg = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -939614623
                    Colors.ToolStrip.MenuItemTextDisabled = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case 427212835
                    Colors.ToolStrip.MenuItemMargin = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 1842420099
                    ' The check box colours are set channel by channel from separate entries. Each
                    ' entry changes one colour of MenuItemCheckBox and leaves the others as they
                    ' were.
                    Colors.ToolStrip.MenuItemCheckBox.ForeColor = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -653737108
                    Colors.ToolStrip.MenuItemCheckBox.BackColor = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -529536699
                    Colors.ToolStrip.MenuItemCheckBox.BorderColor = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case -289653438
                    Colors.ToolStrip.MenuItemCheckBoxSelected.BackColor = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case -1697670355
                    Colors.ToolStrip.MenuItemCheckBoxSelected.BorderColor = readerScope.SkinReaderInstance.GetColorElement.BorderColor
                  Case 1067992713
                    Colors.ToolStrip.MenuItemSeparator = readerScope.SkinReaderInstance.GetColorElement.BackColor
                  Case 396634296
                    Colors.ToolStrip.MenuItemButtonText = readerScope.SkinReaderInstance.GetColorElement.ForeColor
                  Case -467868514
                    Colors.ToolStrip.MenuItemButtonSelected = readerScope.SkinReaderInstance.GetColorElement
                  Case 2069422305
                    Colors.ToolStrip.MenuHeader = readerScope.SkinReaderInstance.GetColorElement

                  ' ----  settings -----
                  Case 277945794
                    ' This entry can only switch native window borders on. Any other value leaves
                    ' EffectiveUseNativeWindowBorders as it was, including True from an earlier
                    ' entry or file.
                    If String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0 Then
                      GuiSettings.EffectiveUseNativeWindowBorders = True
                    End If
                  Case -545041604
                    ' Boolean settings compare the text to true, ignoring case. TRUE or True give
                    ' True, while 1, yes or an empty value give False. The settings below use the
                    ' same comparison.
                    Settings.UseNativeButtons = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case 2100509242
                    Settings.UseArtworkBorders = String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0
                  Case -1378515669
                    Settings.UseSquareTabCorners = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case -172602383
                    Settings.AlwaysUseColumnBrowserColors = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case 1565748559
                    Settings.CenteredTabInCaptionBarCustomised = True
                    ' Any value for this setting marks centred caption tabs as customised, while
                    ' support follows the text. See the blended caption tab entry for how the two
                    ' interact depending on order.
                    Settings.CenteredTabInCaptionBarIsSupported = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case 481567871
                    ' The shared delegate reads the size into paddingScope.SizeValue, which is
                    ' read straight after. Each side of the frame padding is filled in the same
                    ' way.
                    readPadding.Invoke()
                    Settings.ApplicationFramePadding.Left = paddingScope.SizeValue
                  Case -251487655
                    readPadding.Invoke()
                    Settings.ApplicationFramePadding.Right = paddingScope.SizeValue
                  Case -1865682527
                    readPadding.Invoke()
                    Settings.ApplicationFramePadding.Top = paddingScope.SizeValue
                  Case -612324223
                    readPadding.Invoke()
                    Settings.ApplicationFramePadding.Bottom = paddingScope.SizeValue
                  Case 1680088117
                    Dim sliderMargin As Integer
                    ' A value that does not parse leaves the margin at 0, and 0 is what gets
                    ' passed to DpiScaledPx. A numeric text such as 4 is parsed and then scaled
                    ' for the display.
                    Integer.TryParse(readerScope.SkinReaderInstance.ReadString(), sliderMargin)
                    Settings.ScrollBarSliderMargin = Display.DpiScaledPx(sliderMargin)
                  Case 320317002
                    ' On a failed parse, TryParse writes 0 to the margin. Parsed values above 10
                    ' are capped at 10, so 25 becomes 10. Values of 10 or less are kept, negative
                    ' ones included.
                    Integer.TryParse(readerScope.SkinReaderInstance.ReadString(), Settings.ScrollBarPanelMargin)
                    If Settings.ScrollBarPanelMargin > 10 Then
                      Settings.ScrollBarPanelMargin = 10
                    End If
                  Case 461607526
                    Settings.ScrollBarHighlightMouseOverPanel = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case -587939584
                    Settings.ScrollBarLowlightNarrowOnly = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case 2145255028
                    Settings.UseModernMenuButton = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case 1016108947
                    Settings.MenuButtonSharp = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case 464044808
                    Settings.ScrollBarNoArrows = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                    ' The effective no-arrows flag follows the skin only when narrow scroll bars
                    ' are not in effect. Otherwise it keeps its current value.
                    If Not GuiSettings.EffectiveNarrowScrollBars Then
                      Settings.ScrollBarEffectiveNoArrows = Settings.ScrollBarNoArrows
                    End If
                  Case 1617058785
                    Dim menuButtonOffset As Integer
                    ' A value that fails to parse sets the menu button offset to 0 rather than
                    ' keeping the old offset.
                    Integer.TryParse(readerScope.SkinReaderInstance.ReadString(), menuButtonOffset)
                    Settings.MenuButtonOffset = menuButtonOffset
                  Case 512591286
                    If String.Compare(readerScope.SkinReaderInstance.ReadString(), "Above", StringComparison.OrdinalIgnoreCase) = 0 Then
                      Settings.PlayerSplitProgressDock = DockStyle.Top
                    ElseIf String.Compare(readerScope.SkinReaderInstance.ReadString(), "Below", StringComparison.OrdinalIgnoreCase) = 0 Then
                      Settings.PlayerSplitProgressDock = DockStyle.Bottom
                    ElseIf String.Compare(readerScope.SkinReaderInstance.ReadString(), "Center", StringComparison.OrdinalIgnoreCase) = 0 Then
                      Settings.PlayerSplitProgressDock = DockStyle.Fill
                    Else
                      Settings.PlayerSplitProgressDock = DockStyle.Left
                    End If
                  Case 1318377678
                    ' On a failed parse, WindowBorderWidth is set to 0. The split progress X and Y
                    ' adjustments below behave the same way.
                    Integer.TryParse(readerScope.SkinReaderInstance.ReadString(), Settings.WindowBorderWidth)
                  Case 2035508615
                    Settings.PlayerInfoCentered = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case -2130116261
                    Dim maskOpacity As Double
                    ' The opacity is parsed with the fixed AmericanFormat culture, so a period is
                    ' the decimal mark whatever the user's locale. Only values above 0 and up to
                    ' 0.2 are used; a value outside that range, or one that fails to parse, leaves
                    ' the previous mask in place. For 0.1, alpha is CInt(25.5) = 26, because CInt
                    ' rounds halves to even. For 0.2 it is 51, a black mask at about 20 percent.
                    If Double.TryParse(readerScope.SkinReaderInstance.ReadString(), Globalization.NumberStyles.Number, EnvironmentSettings.AmericanFormat, maskOpacity) _
                      AndAlso maskOpacity > 0 AndAlso maskOpacity <= 0.2 Then
                      Settings.ArtworkDisplayMaskColor = Color.FromArgb(CInt(maskOpacity * 255), Color.Black)
                      Settings.ArtworkDisplayMask = New SolidBrush(Settings.ArtworkDisplayMaskColor)
                    End If
                  Case -2073095880
                    Integer.TryParse(readerScope.SkinReaderInstance.ReadString(), Settings.PlayerSplitProgressXAdj)
                  Case -1939205832
                    Integer.TryParse(readerScope.SkinReaderInstance.ReadString(), Settings.PlayerSplitProgressYAdj)
                  Case -171003702
                    ' The icon name is stored as the raw text of the entry, without parsing or
                    ' checking.
                    Settings.DefaultIconName = readerScope.SkinReaderInstance.ReadString
                  Case -1261775554
                    Settings.ForceUseNativeWindow = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                    ' Forcing the native window also forces native borders. A False value leaves
                    ' EffectiveUseNativeWindowBorders unchanged.
                    If Settings.ForceUseNativeWindow Then
                      GuiSettings.EffectiveUseNativeWindowBorders = True
                    End If
                  Case -1284426404
                    Settings.DisableSinglePxBorder = (String.Compare(readerScope.SkinReaderInstance.ReadString(), "true", StringComparison.OrdinalIgnoreCase) = 0)
                  Case -1608605663
                    Colors.TopBorder = readerScope.SkinReaderInstance.GetColorElement.BorderColor

                  ' ----  images ----
                  Case 688282679
                    ' When the splash screen is off, this entry is skipped and no bitmap is read.
                    ' Here and below, the new image is read before the old one is disposed, so an
                    ' entry that cannot be read leaves the old image in use.
                    If GuiSettings.ShowSplashScreen Then
                      Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadBitmap
                      ImageGallery.SplashScreenBackground.Dispose()
                      ImageGallery.SplashScreenBackground = newImage
                    End If
                  Case -663114390
                    ' For the three check images the read is guarded locally. A failing image
                    ' leaves the old one in place and, unlike other entries, is not logged,
                    ' because the outer Catch never sees the exception.
                    Try
                      ImageGallery.SmallCheckTick = readerScope.SkinReaderInstance.ReadScaledBitmap
                    Catch
                    End Try
                  Case 1513069963
                    Try
                      ImageGallery.SmallCheckTickDisabled = readerScope.SkinReaderInstance.ReadScaledBitmap
                    Catch
                    End Try
                  Case -766100460
                    Try
                      ImageGallery.CheckUnknown = readerScope.SkinReaderInstance.ReadScaledBitmap
                    Catch
                    End Try
                  Case -1012326748
                    ImageGallery.LargeTickOverride = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -888402318
                    ImageGallery.UnknownAlbumImageOverride = readerScope.SkinReaderInstance.ReadBitmap
                  Case -1744040843
                    ' The override flag is set before the new icon is read, so it is True even if
                    ' the read fails.
                    ImageGallery.UnknownArtistImageOverride = True
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadBitmap
                    ' The old icon is disposed only after the new one was read. ArtistIconLarge
                    ' must already hold an image, because Dispose on Nothing throws: the entry is
                    ' then logged as failed and the new image is not stored. The other swaps that
                    ' call Dispose without a check share this rule.
                    ImageGallery.ArtistIconLarge.Dispose()
                    ImageGallery.ArtistIconLarge = newImage
                  Case -26496748
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadBitmap
                    ImageGallery.RssFeed.Dispose()
                    ImageGallery.RssFeed = newImage
                  Case -1891350560
                    ImageGallery.LastFmLove = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1740007276
                    ImageGallery.LastFmLoveSelectedActive = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 2091136701
                    ImageGallery.LastFmNotLove = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ' The customised flag is set after the read, so it becomes True only when the
                    ' bitmap was read without an exception. The later Customised flags and
                    ' FolderOverriden follow the same order.
                    ImageGallery.LastFmNotLoveCustomised = True
                  Case 1930945923
                    ImageGallery.PlayerLastFmLove = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -469620263
                    ImageGallery.PlayerLastFmNotLove = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.PlayerLastFmNotLoveCustomised = True
                  Case -19789542
                    ImageGallery.MiniPlayerLastFmLove = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -535312797
                    ImageGallery.MiniPlayerLastFmLoveBright = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1843638382
                    ImageGallery.MiniPlayerLastFmNotLove = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.MiniPlayerLastFmNotLoveCustomised = True
                  Case 558083821
                    ImageGallery.MusicLibraryNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 187421471
                    ImageGallery.InboxNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 507454711
                    ImageGallery.HistoryNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1619180584
                    ImageGallery.BookmarkNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1204589671
                    ImageGallery.PodcastsNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1708333759
                    ImageGallery.RadioNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -662801112
                    ImageGallery.AudioBooksNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1675569859
                    ImageGallery.VideoNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -626377651
                    ImageGallery.NowPlayingNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1876544697
                    ' MusicExplorerNodeRead is set before the read, so it stays True even if the read fails.
                    MusicExplorerNodeRead = True
                    ImageGallery.MusicExplorerNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 2039839038
                    ImageGallery.SearchResultsNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -227740274
                    ' This id also writes NowPlayingNode, so whichever of the two node entries
                    ' comes later decides the image.
                    ImageGallery.NowPlayingNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1108012255
                    ' PlaylistNodeRead is set before the read, so it stays True even if the read fails.
                    PlaylistNodeRead = True
                    ImageGallery.PlaylistNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -721226683
                    ImageGallery.PlaylistSmartNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 246813575
                    ImageGallery.PlaylistAutoDjNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1990086960
                    ImageGallery.PlaylistMixerNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1435750127
                    ImageGallery.PlaylistDirectoryNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 1903794476
                    ImageGallery.PlaylistFolder = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 1377681682
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ' Unlike the other swapped images, the old track search image may be Nothing,
                    ' so it is only disposed when present.
                    If ImageGallery.TrackSearchNode IsNot Nothing Then ImageGallery.TrackSearchNode.Dispose()
                    ImageGallery.TrackSearchNode = newImage
                  Case -1969524411
                    ImageGallery.UpcomingConcertsNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1915061455
                    ImageGallery.UpcomingReleasesNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1471865213
                    ImageGallery.WebBrowserPluginNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -358851549
                    ImageGallery.LastFmPluginNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 438517797
                    ImageGallery.VisualiserNode = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -670367035
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.EditSave.Dispose()
                    ImageGallery.EditSave = newImage
                  Case -933019973
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadBitmap
                    ImageGallery.ZeroRating.Dispose()
                    ImageGallery.ZeroRating = newImage
                  Case 1921835931
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ' For BrowseBackOn and the other indexed image arrays, the entries here write
                    ' only slot 0. AddTabButton is the exception, with entries for slots 0 and 1.
                    ImageGallery.BrowseBackOn(0).Dispose()
                    ImageGallery.BrowseBackOn(0) = newImage
                  Case 1650336927
                    ImageGallery.BrowseBackOff(0) = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 2052821860
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.BrowseForwardOn(0).Dispose()
                    ImageGallery.BrowseForwardOn(0) = newImage
                  Case -1404040789
                    ImageGallery.BrowseForwardOff(0) = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 1110147132
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.PanelLayout(0).Dispose()
                    ImageGallery.PanelLayout(0) = newImage
                  Case -1525747304
                    ImageGallery.PanelLayoutDisabled(0) = readerScope.SkinReaderInstance.ReadScaledBitmap
                  ' Two ids load the same notification image, so the later of the two entries
                  ' decides it.
                  Case -17022367, 1245982853
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.Notifications(0).Dispose()
                    ImageGallery.Notifications(0) = newImage
                  Case 299336411
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.DeviceReady(0).Dispose()
                    ImageGallery.DeviceReady(0) = newImage
                    ' DeviceReadyRead is set after the read, so it becomes True only when the bitmap was read
                    ' without an exception.
                    DeviceReadyRead = True
                  Case -1271236361
                    Dim newImage As Bitmap = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.DownloadButton(0).Dispose()
                    ImageGallery.DownloadButton(0) = newImage
                  Case -675157424
                    ImageGallery.SearchMenuButton(0) = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1563468785
                    ' PlayingAlertOverriden is set before the read, so it stays True even when the
                    ' read fails and the old alert image is kept.
                    ImageGallery.PlayingAlertOverriden = True
                    ImageGallery.PlayingAlert = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -80998934
                    ImageGallery.PlayingAlertPaused = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 676998968
                    ImageGallery.PlayingAlertHighlighted = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 575429407
                    ImageGallery.PlayingAlertHighlightedPaused = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1276393323
                    ImageGallery.PlayingTrack = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 1659905949
                    ImageGallery.CancelIcon = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.CancelIconCustomised = True
                  Case 1392457410
                    ImageGallery.FileInfoAlert = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1109892849
                    ImageGallery.ExternalWebsite = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 455526485
                    ImageGallery.AddTabButton(0) = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -606182759
                    ImageGallery.AddTabButton(1) = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case -1381325189
                    ImageGallery.ConsolidateButtonsIcon = readerScope.SkinReaderInstance.ReadScaledBitmap
                  Case 1891372984
                    ImageGallery.Folder = readerScope.SkinReaderInstance.ReadScaledBitmap
                    ImageGallery.FolderOverriden = True
                  Case 1646998749
                    ImageGallery.CaptionBarIcon = readerScope.SkinReaderInstance.ReadScaledBitmap

                  '? window borders
                  Case 294702731
                    ' Border and window button images are read with ReadBitmap rather than
                    ' ReadScaledBitmap.
                    ImageGallery.FormTopLeftBorder = readerScope.SkinReaderInstance.ReadBitmap
                  Case 2043008185
                    ImageGallery.FormTopBorderBase = readerScope.SkinReaderInstance.ReadBitmap
                  Case 680370427
                    ImageGallery.FormTopRightBorder = readerScope.SkinReaderInstance.ReadBitmap
                  Case 1247246715
                    ImageGallery.FormLeftBorderBase = readerScope.SkinReaderInstance.ReadBitmap
                  Case 1652300762
                    ImageGallery.FormRightBorderBase = readerScope.SkinReaderInstance.ReadBitmap
                  Case 417864278
                    ImageGallery.FormBottomLeftBorder = readerScope.SkinReaderInstance.ReadBitmap
                  Case 600796000
                    ImageGallery.FormBottomBorderBase = readerScope.SkinReaderInstance.ReadBitmap
                  Case 32512621
                    ImageGallery.FormBottomRightBorder = readerScope.SkinReaderInstance.ReadBitmap
                  ' Each window button has two ids that load the same image, so the later of the
                  ' two entries decides it.
                  Case 107356311, 1848102868
                    ImageGallery.FormMinimiseButton = readerScope.SkinReaderInstance.ReadBitmap
                  Case -177116258, 1289881645
                    ImageGallery.FormMaximiseButton = readerScope.SkinReaderInstance.ReadBitmap
                  Case 1864684759, 1865602263
                    ImageGallery.FormRestoreButton = readerScope.SkinReaderInstance.ReadBitmap
                  Case -729753283, 124180797
                    ImageGallery.FormCloseButton = readerScope.SkinReaderInstance.ReadBitmap
                  Case -838161554, -634344594
                    ImageGallery.FormMinimiseHighlightButton = readerScope.SkinReaderInstance.ReadBitmap
                  Case -304662585, -100845625
                    ImageGallery.FormMaximiseHighlightButton = readerScope.SkinReaderInstance.ReadBitmap
                  Case 323745260, 1930140599
                    ImageGallery.FormRestoreHighlightButton = readerScope.SkinReaderInstance.ReadBitmap
                  Case -1035803836, -664788095
                    ImageGallery.FormCloseHighlightButton = readerScope.SkinReaderInstance.ReadBitmap
                End Select
              Catch ex As Exception
                ' The log line carries the element id and the exception message. Nothing is
                ' rethrown, so loading continues with the next node.
                ErrorHandler.LogMessage("Unable to load element: " & elementId & " - " & ex.Message)
              End Try
            ElseIf String.Compare(readerScope.SkinReaderInstance.Name, "variables", StringComparison.Ordinal) = 0 Then
              ' Read the variables
              readerScope.SkinReaderInstance.ReadVariables()
            ElseIf String.Compare(readerScope.SkinReaderInstance.Name, "layout", StringComparison.Ordinal) = 0 Then
              ' Add the element to the collection
              Dim layoutSkinElement As SkinElement = readerScope.SkinReaderInstance.ReadElement
              ' A layout element with Id None goes to the unnamed list, and one marked Ignore is
              ' dropped. Any other element is stored at the slot of its Id in the current target
              ' array, replacing an element with the same Id from an earlier entry or file.
              If layoutSkinElement.Id = SkinElementType.None Then
                unnamedElements.Add(layoutSkinElement)
              ElseIf layoutSkinElement.Id <> SkinElementType.Ignore Then
                targetElements(layoutSkinElement.Id) = layoutSkinElement
              End If
              If layoutSkinElement.Id = SkinElementType.Player Then
                ' The player element marks the panel as custom. When it has a fixed height, the
                ' fixed panel height is the height of its first image in its first image set,
                ' passed through GetDpiScaledHeight.
                IsCustomPanel = True
                targetElements(SkinElementType.Player).FixedHeight = layoutSkinElement.FixedHeight
                If layoutSkinElement.FixedHeight Then
                  PlayerFixedPanelHeight = Display.GetDpiScaledHeight(layoutSkinElement.SourceImages(0)(0).Height)
                End If
              ElseIf layoutSkinElement.Id = SkinElementType.VolumeSlidebar Then
                ' For new skins, volume bar is free-floating. For older skins (4 image sets), volume bar knob is separate from bar, and it is a child of the volume bar.
                ' So when loading older skins add a dummy volume bar button element:
                Dim borders(1) As SkinElementLocationRule
                ' The dummy button takes the volume bar's first two layout rules, so a volume bar
                ' layout entry must carry at least two rules. Otherwise the index throws outside
                ' any Try and ends the load.
                borders(0) = layoutSkinElement.LayoutRules(0)
                borders(1) = layoutSkinElement.LayoutRules(1)
                Dim imgsrc() As Bitmap = Nothing
                ' With two or more image sets the button uses the second set. Otherwise it gets a
                ' three-slot array whose entries are all Nothing, since ReDim imgsrc(2) gives
                ' indexes 0 to 2.
                If layoutSkinElement.ImageSetCount >= 2 Then
                  imgsrc = layoutSkinElement.Images(1)
                Else
                  ReDim imgsrc(2)
                End If
                ' The dummy button shares the volume bar's parent and button-icon flag. It is
                ' written into the same target array as the volume bar, so a wave bar layout gets
                ' its own dummy. A volume button layout entry read afterwards replaces it.
                targetElements(SkinElementType.VolumeButton) = New SkinElement(SkinElementType.VolumeButton, borders, New Bitmap()() {imgsrc}, layoutSkinElement.Parent, layoutSkinElement.DrawButtonIcon, 0, 0, False, False)
              ElseIf layoutSkinElement.Id = SkinElementType.ShuffleButton AndAlso layoutSkinElement.ImageSetCount = 3 Then
                ' older 3-way skins
                IsAutoDjInPlayerPanel = True
              End If
            ElseIf readerScope.SkinReaderInstance.Name = "root" Then
              Try
                ' GetDependsOn gives the dependency name. An empty or Nothing name means there is
                ' no dependency, and nothing more happens in this branch.
                dependsOn = readerScope.SkinReaderInstance.GetDependsOn()
                If Not String.IsNullOrEmpty(dependsOn) Then
                  ' LoadingDependency is True only while LoadDependency.Invoke runs for the dependency. This changes which
                  ' branch of the replacement copy at the end can apply.
                  LoadingDependency = True
                  ' A name ending in .xml or .xmlc, in any letter case, is used as given; any
                  ' other name gets .xml appended. So base becomes base.xml, while base.xmlc stays
                  ' as it is. The dependency file is looked up in the same folder as the current
                  ' skin.
                  Dim fileName As String = If((dependsOn.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) OrElse dependsOn.EndsWith(".xmlc", StringComparison.OrdinalIgnoreCase)), dependsOn, (dependsOn & ".xml"))
                  Dim dependencyUrl As Url = FileLocation.BuildUrl(skinUrl.FolderPath, fileName)
                  ' The nested Load runs to completion here, before this file's following nodes
                  ' are read. The dependency's values are therefore in place first, and this
                  ' file's later entries overwrite them.
                  LoadDependency.Invoke(dependencyUrl)
                End If
              Catch ex As Exception
                ' If the dependency fails to load or GetDependsOn throws, the error is logged and
                ' this file carries on with its own entries.
                ErrorHandler.LogMessage("Unable to load dependency: " & dependsOn & " - " & ex.Message)
              End Try
              ' This reset sits after the Try, so LoadingDependency goes back to False whether the dependency
              ' loaded or failed. Without it, the replacement copy at the end would keep treating
              ' this file as a dependency.
              LoadingDependency = False
            End If
          Loop
          ' Copy the replacement collections to the currentTheme
          If readerScope.SkinReaderInstance.ReplacementRulesConfigured OrElse (Not LoadingDependency AndAlso Not ReplacementsCopied) Then
            ReplacementsCopied = True
            BufferingMargin = readerScope.SkinReaderInstance.BufferingMargin
            SpectrumReplacement = readerScope.SkinReaderInstance.SpectrumReplacement
            TrackRatingReplacement = readerScope.SkinReaderInstance.TrackRatingReplacement
            TrackLoveReplacement = readerScope.SkinReaderInstance.TrackLoveReplacement
          End If
        End Using
        ' This runs at the end of every Load, so after a dependency chain the outermost file,
        ' which finishes last, sets PlayerPanelHeight. It uses the height of the first image in
        ' slot 0 of ControlElements, without DPI scaling, and only when that slot holds an
        ' element.
        Dim controlElementsArray() As SkinElement = ControlElements
        If controlElementsArray(0) IsNot Nothing Then PlayerPanelHeight = controlElementsArray(0).Images(0)(0).Height
      End Sub
    End Class
    ''' <summary>
    ''' Loads the skin file and, through LoadDependency, the files it depends on, all into one
    ''' OptionsClosure, whose flags the whole chain shares.
    ''' </summary>
    Private Shared Sub LoadFileXml(ByVal skinUrl As Url)
      ' The closure starts with no outer state. Its LoadDependency points back at its own Load, so
      ' every file in the chain is read by the same instance and sets the same flags, such as
      ' StarRatingRead and ReplacementsCopied.
      Dim loader As New OptionsClosure(Nothing)
      loader.LoadDependency = New ReadSkinDelegate(AddressOf loader.Load)
      ' Errors outside element entries and dependency loads, such as a layout node that throws,
      ' end the load here and pass to the caller.
      loader.Load(skinUrl)
      ' What the skin files supplied decides the defaults LoadSkin fills in afterwards.
      Skin.SetMetricsRead(loader.SliderButtonRead, loader.NowPlayingTabsBarRead)
      ' ThemeColor holds the border colour from the last theme colour entry read anywhere in the
      ' chain. If no such entry was read, it keeps the value the closure started with.
      Colors.Controls.SearchBoxHeaderBar.BottomBorderHighlight = loader.ThemeColor
    End Sub

#End Region

  End Class
End Namespace
