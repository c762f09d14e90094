' Builds the program's active theme. Initialise either fills the colour tree from system colours
' for the "Windows Theme" choice or loads a skin file through LoadSkin. It then fills each colour
' group the skin left empty from a related group, settles the scroll bar and window border modes,
' and prepares the title bar button and status icons. LoadSkin resolves the skin path (bundled,
' per-user or picked at random), retries with the other of the .xml and .xmlc extensions when the
' file is missing, and adjusts the player, lyrics and border-corner settings. All results are kept
' in public shared fields such as Settings, Colors, ControlElements and WindowBorderType, which
' LoadSkin and SetMainPlayerColors write while Initialise runs.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports MusicBee.Controls

Namespace Settings
    Partial Friend Class CurrentTheme

        ''' <summary>
        ''' Set to True by LoadSkin when the skin defines flat player colours. While it stays False,
        ''' LoadSkin copies the player control colours into the progress button, applies the
        ''' dark-background icon swaps and may switch to the small device-ready image.
        ''' </summary>
        Shared customSkinScaled As Boolean = False
        Shared firstInitialisation As Boolean = True

        ''' <summary>
        ''' ReadOnly fixes only the reference. Initialise and LoadSkin overwrite the members in
        ''' place, for example forcing native buttons and windows for the Windows Theme and clamping
        ''' the scroll bar slider margin.
        ''' </summary>
        Public Shared ReadOnly Settings As New Skin.ThemeSettings
        ''' <summary>
        ''' The whole colour tree. An empty colour in it is read throughout this class as "not
        ''' defined by the skin", and such a colour is then filled from a related group.
        ''' </summary>
        Public Shared ReadOnly Colors As New Skin.ThemeColors

        ''' <summary>
        ''' Set only in Initialise. It is Wide unless the system is Windows 8 or later with an
        ''' opaque DWM accent and custom window borders.
        ''' </summary>
        Public Shared WindowBorderType As FormWindowBorderType

        ''' <summary>
        ''' Holds 23 slots, 0 to 22, indexed by SkinElementType values as
        ''' IsPlayingTrackTextOverlapProgressBar does. If slot 0 is still Nothing after loading,
        ''' Initialise turns on IsAutoDjInPlayerPanel.
        ''' </summary>
        Public Shared ReadOnly ControlElements(22) As SkinElement
        Private Shared ReadOnly backupControlElements(22) As SkinElement
        Private Shared ReadOnly waveBarElements(22) As SkinElement

        Public Shared PlayerPanelHeight As Integer = 35
        Public Shared PlayerFixedPanelHeight As Integer = -1
        Public Shared TrackLoveTopBottom(1) As Integer
        Public Shared SpectrumReplacement As SkinElementLocationRule
        Public Shared TrackRatingReplacement As SkinElementLocationRule
        Public Shared TrackLoveReplacement As SkinElementLocationRule
        Public Shared BufferingMargin As Padding
        Public Shared IsStandardPlayerLayout As Boolean
        Public Shared IsAutoDjInPlayerPanel As Boolean
        Public Shared IsCustomPanel As Boolean = False

        Public Shared MultiLineTrackText As Boolean = False
        Public Shared TrackPositionFontSize As Single = 0
        Public Shared ProgressBarHeightAdjusted As Boolean


        ''' <summary>
        ''' Run this once before any themed painting. Either branch leaves Colors partly filled, and
        ''' everything after the If fills empty groups from others, so the order of the fallback
        ''' blocks matters where one group is copied from another.
        ''' </summary>
        Public Shared Sub Initialise()
            ' The Windows Theme loads no skin file. Its colours are fixed RGB values or
            ' SystemColors, and it forces native buttons, native window borders and system
            ' colours.
            If GuiSettings.SkinFilename = "Windows Theme" Then
                Settings.UseNativeButtons = True
                Settings.ForceUseNativeWindow = True
                Settings.UseSystemColors = True
                GuiSettings.EffectiveUseNativeWindowBorders = True
                Colors.Panel.HeaderButtonOverride.Default.ForeColor = Color.FromArgb(205, 205, 205)
                Colors.Panel.HeaderButtonOverride.Disabled.ForeColor = Color.FromArgb(157, 157, 157)
                ' A single colour derived from SystemColors.Control and ControlDark. The header
                ' bar and the sub-panel header both use it for their two background values, so the
                ' two headers match with no gradient.
                Dim headerBarColor = ColorElement.GetMidColor(SystemColors.Control, SystemColors.ControlDark, 0.3)
                Colors.HeaderBar.BackColor = headerBarColor
                Colors.HeaderBar.BackColor2 = headerBarColor
                Colors.HeaderBar.ForeColor = SystemColors.ControlText
                Colors.Panel.Body.Default.BorderColor = Color.FromArgb(175, 175, 175)
                Colors.Panel.SubPanelHeader.Default.BackColor = headerBarColor
                Colors.Panel.SubPanelHeader.Default.BackColor2 = headerBarColor
                Colors.Panel.SubPanelHeader.Default.ForeColor = SystemColors.ControlText
                Colors.Tabs.HeaderBar.Separator = Color.FromArgb(90, 90, 90)
                Colors.Panel.SectionHeader.Default.BorderColor = Color.FromArgb(210, 210, 210)
                Colors.Controls.FaintLine.BackColor = SystemColors.MenuBar
                Colors.Controls.FaintLine.BackColor2 = SystemColors.MenuBar
                Colors.Player.ProgressBarMiddle.BackColor = Color.FromArgb(205, 205, 205)
                Colors.Player.WavebarInner.ForeColor = Color.FromArgb(223, 184, 60)
                Colors.Player.WavebarInner.ForeColor2 = Color.FromArgb(130, 130, 130)
                Colors.Player.Wavebar.ForeColor = Color.FromArgb(193, 156, 30)
                Colors.Player.Wavebar.ForeColor2 = Color.FromArgb(100, 100, 100)
                Colors.Player.SpectrumDefault = Color.FromArgb(180, 180, 180)
                Colors.Player.SpectrumDead = Color.FromArgb(150, 150, 150)
                Colors.Player.SpectrumHigh = Color.FromArgb(80, 80, 80)
                Colors.Player.SpectrumMedium = Color.FromArgb(70, 70, 70)
                Colors.Player.SpectrumLow = Color.FromArgb(60, 60, 60)
                Colors.Controls.TicketsButton.BackColor = Color.FromArgb(80, 80, 80)
                Colors.Controls.TicketsButton.ForeColor = Color.WhiteSmoke
                Colors.Tabs.HeaderBar.InactiveTabIconMask.BackColor = Color.FromArgb(180, 0, 0, 0)
                Colors.Content(0).Body.Header.Default.BorderColor = Color.FromArgb(165, 165, 165)
                Colors.StatusBarStandalone.BorderColor = Color.FromArgb(200, 200, 200)
                ' The same step LoadSkin takes: the narrow mini player display is the player
                ' display panel with BackColor2 set equal to BackColor.
                Colors.NarrowMiniPlayerDisplay = Colors.Player.DisplayPanel
                Colors.NarrowMiniPlayerDisplay.BackColor2 = Colors.NarrowMiniPlayerDisplay.BackColor
            Else
                ' Set before LoadSkin runs, so it is in place whether or not the skin loads.
                Settings.ApplicationFramePadding = New Padding(2)

                ' On failure, any exception other than FileNotFoundException, or a missing file
                ' that is already MusicBee3.xmlc, ends with native window borders. Any other
                ' missing skin is replaced in GuiSettings by MusicBee3.xmlc and loaded once more.
                ' That new filename stays even if this second load also fails.
                Try
                    LoadSkin()
                Catch ex As Exception
                    If ((Not TypeOf ex Is FileNotFoundException) OrElse (String.Compare(GuiSettings.SkinFilename, "MusicBee3.xmlc", StringComparison.OrdinalIgnoreCase) = 0)) Then
                        GuiSettings.EffectiveUseNativeWindowBorders = True
                    Else
                        Try
                            GuiSettings.SkinFilename = "MusicBee3.xmlc"
                            LoadSkin()
                        Catch
                            GuiSettings.EffectiveUseNativeWindowBorders = True
                        End Try
                    End If
                End Try
            End If

            ' Slot 0 being empty after loading is the only test here for placing auto DJ in the
            ' player panel.
            If ControlElements(0) Is Nothing Then
                IsAutoDjInPlayerPanel = True
            End If

            If PanelConfiguration.MainForm.EffectiveTabsInCaptionBar OrElse PanelConfiguration.MainForm.CommandButtonsDock = CommandButtonsDock.Separate Then
                'Native window borders not supported with classic style menubar or tab bar embedded in caption
                If GuiSettings.EffectiveUseNativeWindowBorders Then
                    ' The Windows Theme sets ForceUseNativeWindow, so with tabs in the caption or
                    ' a separate command button dock, it keeps native borders while skins lose
                    ' them.
                    If Not Settings.ForceUseNativeWindow Then
                        GuiSettings.EffectiveUseNativeWindowBorders = False
                    End If
                End If
            End If

            ' Mono paints no system scroll bar in a window's scroll bar strip, so there the program
            ' draws its own bars, in the system's scroll bar colours where the skin gives none.
            If Settings.UseNativeScrollBars AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
                ' The system scroll bar colours are substituted only when the skin has no slider
                ' colour. The panel and control scroll bars then share one colour set.
                Settings.UseNativeScrollBars = False
                If Colors.Panel.ScrollBar.Slider.Default.BackColor.IsEmpty Then
                    Dim systemBar As Skin.ScrollBarColorSet
                    systemBar.Background = New ColorElement With {.BackColor = SystemColors.ScrollBar, .BackColor2 = SystemColors.ScrollBar}
                    systemBar.Thumb = New ColorElement With {.BackColor = SystemColors.Control, .BackColor2 = SystemColors.Control, .BorderColor = SystemColors.ControlDark, .ForeColor = SystemColors.ControlText}
                    systemBar.Slider.Default = New ColorElement With {.BackColor = SystemColors.ControlDark, .BackColor2 = SystemColors.ControlDark, .BorderColor = SystemColors.ControlDark}
                    Colors.Panel.ScrollBar = systemBar
                    Colors.Controls.ScrollBar = systemBar
                End If
            End If

            ' Three cases. Native scroll bars are never narrow. The user's narrow option gives
            ' narrow bars without arrows. Otherwise the bars are narrow only when the skin gives a
            ' panel margin above 0.
            If Settings.UseNativeScrollBars Then
                GuiSettings.EffectiveNarrowScrollBars = False
            ElseIf GuiSettings.NarrowScrollBars Then
                Settings.ScrollBarEffectiveNoArrows = True
                GuiSettings.EffectiveNarrowScrollBars = True
            Else
                GuiSettings.EffectiveNarrowScrollBars = Settings.ScrollBarPanelMargin > 0
            End If

            If GuiSettings.EffectiveNarrowScrollBars Then
                ' Narrow bars get a slider margin of at least 2 DPI-scaled pixels. The outer
                ' margin is 8 scaled pixels for the user option, or else the skin's own margin
                ' scaled.
                If Settings.ScrollBarSliderMargin < Display.DpiScaledPx(2) Then
                    Settings.ScrollBarSliderMargin = Display.DpiScaledPx(2)
                End If
                If GuiSettings.NarrowScrollBars Then
                    GuiSettings.NarrowScrollBarMargin = Display.DpiScaledPx(8)
                Else
                    GuiSettings.NarrowScrollBarMargin = Display.DpiScaledPx(Settings.ScrollBarPanelMargin)
                End If
            End If
            Dim vscrollW = SystemInformation.VerticalScrollBarWidth
            If GuiSettings.EffectiveNarrowScrollBars Then
                vscrollW \= 2
            End If
            ' The slider margin must stay below half the bar width. Example: a 17 px bar that is
            ' narrow becomes 8, so 8\2-1 = 3, and a margin of 3 or more is cut to 2. A 17 px bar
            ' that is not narrow gives 17\2-1 = 7, so the margin is cut to 6. This runs after the
            ' 2-pixel minimum, so it can undo that minimum on very thin bars.
            If Settings.ScrollBarSliderMargin >= (vscrollW \ 2) - 1 Then
                Settings.ScrollBarSliderMargin = (vscrollW \ 2) - 2
            End If

            WindowBorderType = FormWindowBorderType.Wide
            ' A border width of 0 gives None. A width of 4 stays Wide. Any other width gives
            ' SinglePx unless the skin disables single-pixel borders.
            If (EnvironmentSettings.OsVersion >= WindowsVersion.Win8 AndAlso EnvironmentSettings.DwmOpaqueAccentColor _
                AndAlso Not GuiSettings.EffectiveUseNativeWindowBorders) Then
                If Settings.WindowBorderWidth = 0 Then
                    WindowBorderType = FormWindowBorderType.None
                ElseIf Settings.WindowBorderWidth <> 4 AndAlso Not Settings.DisableSinglePxBorder Then
                    WindowBorderType = FormWindowBorderType.SinglePx
                End If
            End If
            ' Thin or absent borders with a title bar override colour replace the top border base
            ' with a solid 1x28 bitmap in that colour. The old bitmap is disposed first.
            If WindowBorderType <> FormWindowBorderType.Wide AndAlso Not Colors.TitlebarOverrideColor.IsEmpty Then
                ImageGallery.FormTopBorderBase.Dispose()
                ImageGallery.FormTopBorderBase = New Bitmap(1, 28, PixelFormat.Format32bppPArgb)
                Using g = Graphics.FromImage(ImageGallery.FormTopBorderBase)
                    g.Clear(Colors.TitlebarOverrideColor)
                End Using
            End If

            ' Disabled rows take the default row backgrounds. This happens before FileListContent
            ' is assigned from Row, so the file list sees these values.
            Colors.Content(0).Body.Row.Disabled.BackColor = Colors.Content(0).Body.Row.Default.BackColor
            Colors.Content(0).Body.Row.Disabled.BackColor2 = Colors.Content(0).Body.Row.Default.BackColor2
            Colors.Content(0).Body.AlternateRow.Disabled.BackColor = Colors.Content(0).Body.AlternateRow.Default.BackColor
            Colors.Content(0).Body.AlternateRow.Disabled.BackColor2 = Colors.Content(0).Body.AlternateRow.Default.BackColor2
            Colors.FileListContent = Colors.Content(0).Body.Row
            Colors.Controls.MessageHighlight = Colors.InputPanel.Default
            Colors.Controls.MessageHighlight.ForeColor = Colors.InputPanel.Highlight.ForeColor

            If Colors.Controls.ListHeader.BackColor.IsEmpty Then
                Colors.Controls.ListHeader = Colors.Content(0).Body.Header.Default
            End If
            ' If the skin has no tab panel colours, the tab control uses the input panel colours,
            ' with the border taken from the input control.
            If Colors.Controls.TabPanel.Default.BackColor.IsEmpty Then
                Colors.Controls.TabControl = Colors.InputPanel
                Colors.Controls.TabControl.Default.BorderColor = Colors.Controls.InputControl.Default.BorderColor
            Else
                Colors.Controls.TabControl = Colors.Controls.TabPanel
            End If
            If Colors.ColumnBrowser.Row.Default.BackColor.IsEmpty Then
                ' The picture border is saved first because the whole ColumnBrowser group is then
                ' replaced by FilterPanel.
                Dim borderColor = Colors.ColumnBrowser.PictureBorder
                Colors.ColumnBrowser = Colors.FilterPanel
                Colors.ColumnBrowser.PictureBorder = borderColor
            End If

            If ImageGallery.FormMinimiseButton IsNot Nothing Then
                ' Highlight buttons are generated by brightening the normal ones only when the
                ' skin has no close-highlight image. Only that one image is tested for all four.
                If ImageGallery.FormCloseHighlightButton Is Nothing Then
                    ImageGallery.FormMinimiseHighlightButton = ImagingHelper.GetBrightBitmap(ImageGallery.FormMinimiseButton)
                    ImageGallery.FormRestoreHighlightButton = ImagingHelper.GetBrightBitmap(ImageGallery.FormRestoreButton)
                    ImageGallery.FormMaximiseHighlightButton = ImagingHelper.GetBrightBitmap(ImageGallery.FormMaximiseButton)
                    ImageGallery.FormCloseHighlightButton = ImagingHelper.GetBrightBitmap(ImageGallery.FormCloseButton)
                End If
                ' Scaling comes after the brightening, so generated highlight images are scaled
                ' along with the skin's own images.
                If Display.DpiScale > 1 Then
                    ImageGallery.FormMinimiseButton = ImagingHelper.GetScaledDisposableImage(ImageGallery.FormMinimiseButton)
                    ImageGallery.FormMaximiseButton = ImagingHelper.GetScaledDisposableImage(ImageGallery.FormMaximiseButton)
                    ImageGallery.FormRestoreButton = ImagingHelper.GetScaledDisposableImage(ImageGallery.FormRestoreButton)
                    ImageGallery.FormCloseButton = ImagingHelper.GetScaledDisposableImage(ImageGallery.FormCloseButton)
                    ImageGallery.FormMinimiseHighlightButton = ImagingHelper.GetScaledDisposableImage(ImageGallery.FormMinimiseHighlightButton)
                    ImageGallery.FormMaximiseHighlightButton = ImagingHelper.GetScaledDisposableImage(ImageGallery.FormMaximiseHighlightButton)
                    ImageGallery.FormRestoreHighlightButton = ImagingHelper.GetScaledDisposableImage(ImageGallery.FormRestoreHighlightButton)
                    ImageGallery.FormCloseHighlightButton = ImagingHelper.GetScaledDisposableImage(ImageGallery.FormCloseHighlightButton)
                End If
            End If
            If Colors.Panel.HeaderControlInCaption.Default.ForeColor.IsEmpty Then
                Colors.Panel.HeaderControlInCaption = Colors.Panel.HeaderControl
            End If
            ' Sub-panel scroll bars are filled before the track info and lyrics bars, which copy
            ' from them. The lyrics bar was already set in LoadSkin, so this test finds it empty
            ' only when the sub-panel bar itself was empty there.
            If Colors.Panel.SubPanelScrollBar.Slider.Default.BackColor.IsEmpty Then
                Colors.Panel.SubPanelScrollBar = Colors.Panel.ScrollBar
            End If
            If Colors.LeftNavigatorScrollBar.Slider.Default.BackColor.IsEmpty Then
                Colors.LeftNavigatorScrollBar = Colors.Panel.ScrollBar
            End If
            If Colors.TrackInfoPanelScrollBar.Slider.Default.BackColor.IsEmpty Then
                Colors.TrackInfoPanelScrollBar = Colors.Panel.SubPanelScrollBar
            End If
            If Colors.LyricsPanel.ScrollBar.Slider.Default.BackColor.IsEmpty Then
                Colors.LyricsPanel.ScrollBar = Colors.Panel.SubPanelScrollBar
            End If
            If Colors.ArtworkPanelScrollBar.Slider.Default.BackColor.IsEmpty Then
                Colors.ArtworkPanelScrollBar = Colors.Panel.ScrollBar
            End If
            If Colors.HeaderBar.BackColor.IsEmpty Then
                Colors.HeaderBar = Colors.Panel.SubPanelHeader.Default
            End If
            If Colors.NoArtwork.BackColor.IsEmpty Then
                ' All three no-artwork colours come from the track info body background, adjusted
                ' by 0.09, 0.24 and 0.5 for background, border and foreground.
                Dim backColor = Colors.TrackInfoPanel.Body.Default.BackColor
                Colors.NoArtwork.BackColor = ColorElement.GetBrightnessAdjustedColor(backColor, 0.09F)
                Colors.NoArtwork.BorderColor = ColorElement.GetBrightnessAdjustedColor(backColor, 0.24F)
                Colors.NoArtwork.ForeColor = ColorElement.GetBrightnessAdjustedColor(backColor, 0.5F)
            End If
            ' Content 1 falls back to its own plain splitter colour, and Content 2 takes Content
            ' 1's plain splitter colour.
            If Colors.Content(0).GroupingSplitterBg1.IsEmpty Then
                Colors.Content(0).GroupingSplitterBg1 = Colors.Content(0).Body.Row.Default(0.1)
            End If
            If Colors.Content(1).GroupingSplitterLRBg1.IsEmpty Then
                Colors.Content(1).GroupingSplitterLRBg1 = Colors.Content(1).GroupingSplitterBg1
            End If
            If Colors.Content(2).GroupingSplitterBg1.IsEmpty Then
                Colors.Content(2).GroupingSplitterBg1 = Colors.Content(1).GroupingSplitterBg1
            End If
            If Colors.Controls.FaintLine.BackColor.IsEmpty Then
                Colors.Controls.FaintLine.BackColor = Colors.InputPanel.Default(0.2)
                Colors.Controls.FaintLine.BackColor2 = Colors.Controls.FaintLine.BackColor
            End If

            ImageGallery.CloseReader()
            ' This runs only after all the colour fallbacks above, so it sees the final colours.
            SetSkinnedImageColors()

            If Colors.ModernMiniPlayer.Background.BackColor.IsEmpty Then
                ' The modern mini player reuses the sidebar player colours, but its progress
                ' button colour is cleared to empty.
                Colors.ModernMiniPlayer = Colors.SidebarPlayer
                Colors.ModernMiniPlayer.ProgressButton.BackColor = Color.Empty
            End If

            Dim fileListContent = Colors.FileListContent
            ' The four speaker icons are generated only if the skin supplied none. Default and
            ' highlight text colours give the two tints, and the second argument is True for the
            ' two non-paused icons.
            If ImageGallery.PlayingAlert Is Nothing Then
                ImageGallery.PlayingAlert = ImageGenerator.GetSpeakerIcon(fileListContent.Default.ForeColor, True, 1.1F)
                ImageGallery.PlayingAlertHighlighted = ImageGenerator.GetSpeakerIcon(fileListContent.Highlight.ForeColor, True, 1.1F)
                ImageGallery.PlayingAlertPaused = ImageGenerator.GetSpeakerIcon(fileListContent.Default.ForeColor, False, 1.1F)
                ImageGallery.PlayingAlertHighlightedPaused = ImageGenerator.GetSpeakerIcon(fileListContent.Highlight.ForeColor, False, 1.1F)
            End If
            ' Rebuilt on every call, unlike the icons above.
            ImageGallery.CloseWindowHighlighted = CustomToolStrip.GetCloseHighlightedButton()

            ' Each recolouring happens only when the skin defines that colour, so the stock image
            ' is otherwise left as it is.
            If Not Colors.Controls.EpisodeDownloadingColor.IsEmpty Then
                ImagingHelper.RemapColors(ImageGallery.Downloading, Colors.Controls.EpisodeDownloadingColor, True)
            End If
            If Not Colors.Controls.EpisodeNotPlayed.BackColor.IsEmpty Then
                ImagingHelper.RemapColors(ImageGallery.DownloadNewReady, Colors.Controls.EpisodeNotPlayed.BackColor, True)
            End If

            If Not Colors.Controls.GenreThumbColor.IsEmpty Then
                ImagingHelper.RemapColors(ImageGallery.GenreIconLarge, Colors.Controls.GenreThumbColor, True)
            End If
            If Colors.Controls.DevicePreferencesMenu.Default.BackColor.IsEmpty Then
                Colors.Controls.DevicePreferencesMenu = Colors.Controls.SystemPreferencesMenu
            End If
            If Colors.NowPlayingTrackInfo.BackColor.IsEmpty Then
                ' Fixed colours used only when the skin gives the now-playing track info no
                ' background.
                Colors.NowPlayingTrackInfo.BackColor = Color.FromArgb(75, 25, 25)
                Colors.NowPlayingTrackInfo.ForeColor = Color.FromArgb(235, 235, 235)
            End If
        End Sub

        ''' <summary>
        ''' Throws to Initialise if the skin cannot be read even after the extension swap. On
        ''' success it can rewrite GuiSettings.SkinFilename.
        ''' </summary>
        Private Shared Sub LoadSkin()
            Dim skinPath As Url
            ' A leading backslash means a per-user skin. Example: "\My.xml" resolves to My.xml in
            ' Skins under ApplicationDataPath, while "My.xml" resolves to Skins under StartupPath.
            If Not GuiSettings.SkinFilename.StartsWith("\"c) Then
                skinPath = FileLocation.BuildUrl(EnvironmentSettings.StartupPath, "Skins", GuiSettings.SkinFilename)
            Else
                skinPath = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "Skins", GuiSettings.SkinFilename.Substring(1))
            End If
            If GuiSettings.SkinFilename = "#Random#" Then
                Try
                    Dim skins As New List(Of Url)
                    For Each f In Win32.NativeIO.Directory.EnumerateUrls(FolderLocation.BuildPath(EnvironmentSettings.StartupPath, "Skins"), "*.*", Win32.DirectorySearchOption.ImmediateDirectory, False)
                        ' An extension is accepted when it occurs anywhere in the text
                        ' ".xml.xmlc", so ".xml" and ".xmlc" both pass.
                        If Not String.IsNullOrEmpty(f.FilenameExtension) AndAlso ".xml.xmlc".IndexOf(f.FilenameExtension, StringComparison.OrdinalIgnoreCase) <> -1 Then
                            skins.Add(f)
                        End If
                    Next
                    Dim generator = New Random()
                    ' With no matching files, Next(0) returns 0, skins(0) throws, and the Catch
                    ' falls back to the bundled MusicBee3.xmlc.
                    skinPath = skins(generator.Next(skins.Count))
                Catch
                    skinPath = FileLocation.BuildUrl(FolderLocation.BuildPath(EnvironmentSettings.StartupPath, "Skins"), "MusicBee3.xmlc")
                End Try
            End If

            Dim readSkin As New ReadSkinDelegate(AddressOf LoadFileXml)
            Try
                readSkin.Invoke(skinPath)
            Catch ex As FileNotFoundException
                ' Only a missing file is retried, once, with the other extension. Example:
                ' "Dark.xmlc" is retried as Dark.xml, and on success the saved name becomes
                ' "Dark.xml". A second failure propagates.
                Dim extension = skinPath.FilenameExtension
                If String.Compare(extension, ".xmlc", StringComparison.OrdinalIgnoreCase) = 0 Then
                    skinPath.FilenameExtension = ".xml"
                Else
                    skinPath.FilenameExtension = ".xmlc"
                End If
                readSkin.Invoke(skinPath)
                GuiSettings.SkinFilename = GuiSettings.SkinFilename.Substring(0, GuiSettings.SkinFilename.Length - extension.Length) & skinPath.FilenameExtension
            End Try
            ' Flat player colours are first applied for the bottom pane, so the narrow mini player
            ' display below is taken from bottom-pane colours. After that the colours are applied
            ' again for the configured dock.
            If Not Colors.PlayerFlat.Background.BackColor.IsEmpty Then
                SetMainPlayerColors(WindowDock.BottomPane)
            ElseIf Not Colors.PlayerFlat.ProgressBarMiddle.BackColor.IsEmpty Then
                Colors.Player.ProgressBarMiddle = Colors.PlayerFlat.ProgressBarMiddle
            End If
            Colors.NarrowMiniPlayerDisplay = Colors.Player.DisplayPanel
            Colors.NarrowMiniPlayerDisplay.BackColor2 = Colors.NarrowMiniPlayerDisplay.BackColor
            If Not Colors.PlayerFlat.Background.BackColor.IsEmpty Then
                customSkinScaled = True
                SetMainPlayerColors(LayoutConfiguration.MainPlayerDock)
            End If

            ' The lyrics panel is the general panel with the sub-panel body. Its highlight equals
            ' its default, so highlighted lyric lines are drawn like plain ones.
            Colors.LyricsPanel = Colors.Panel
            Colors.LyricsPanel.Body = Colors.Panel.SubPanelBody
            Colors.LyricsPanel.Body.Highlight = Colors.LyricsPanel.Body.Default
            Colors.LyricsPanel.ScrollBar = Colors.Panel.SubPanelScrollBar

            If Colors.Controls.TicketsButton.BackColor.IsEmpty Then
                Colors.Controls.TicketsButton = Colors.Controls.Button.Default
            End If
            ' Input controls look the same whether or not they are modified.
            Colors.Controls.InputControl.Modified.BackColor = Colors.Controls.InputControl.Default.BackColor

            If Not customSkinScaled Then
                Colors.Player.ProgressButton = Colors.Player.Control.Default
            End If
            If Not customSkinWaveBarAvailable Then
                Colors.InLineMenubar = Colors.Menubar
            End If

            ' GetBrightness ranges from 0 to 1, and values below 0.18 count here as a dark panel
            ' background, which gets higher-contrast node icons.
            If Not customSkinScaled AndAlso Colors.Panel.Body.Default.BackColor.GetBrightness < 0.18 Then
                If customSkinWaveBarAvailable Then
                    ImageGallery.PlaylistDirectoryNode = ImageGallery.PlaylistDirectoryDarkNode 'use a darker icon for contrast on dark background
                    ImagingHelper.RemapColors(ImageGallery.MusicExplorerNode, Color.FromArgb(185, 185, 185), True)
                End If
            End If

            ' If the skin has no control metrics, slider buttons reuse the button colours.
            ' Likewise, missing now-playing tab metrics mean the tab bar colours are reused.
            If Not Skin.ReadControlMetrics() Then
                Colors.Controls.SliderButton = Colors.Controls.Button
            End If
            If Not Skin.ReadNowPlayingTabMetrics() Then
                Colors.NowPlayingTabsBar = Colors.Tabs
            End If

            Colors.Controls.SearchBoxHeaderBar.Default.BorderColor = Colors.Controls.SearchBoxHeaderBar.BottomBorderHighlight
            ' Before Windows 8 with custom borders, a top-left corner pixel that is mostly
            ' transparent (alpha below 128) or matches the red test (R above 220, G and B below
            ' 50) causes the rounded corners to be painted over with the bottom-left border's
            ' corner colour.
            If EnvironmentSettings.OsVersion < WindowsVersion.Win8 AndAlso Not GuiSettings.EffectiveUseNativeWindowBorders AndAlso ImageGallery.FormTopLeftBorder IsNot Nothing Then
                Try
                    Dim cornerColor = ImageGallery.FormTopLeftBorder.GetPixel(0, 0)
                    If cornerColor.A < 128 OrElse (cornerColor.R > 220 AndAlso cornerColor.G < 50 AndAlso cornerColor.B < 50) Then
                        Dim fillColor = ImageGallery.FormBottomLeftBorder.GetPixel(0, 0)
                        ' The top corner images are replaced with ImagingHelper.Clone results
                        ' before SetPixel writes into them.
                        ImageGallery.FormTopLeftBorder = ImagingHelper.Clone(ImageGallery.FormTopLeftBorder)
                        ImageGallery.FormTopRightBorder = ImagingHelper.Clone(ImageGallery.FormTopRightBorder)
                        Dim cornerRadius = 3
                        ' Filled pixels per row: row 0 gets x 0 to 3, row 1 gets x 0 to 1, rows 2
                        ' and 3 get x 0 only. The right corner mirrors this from its own right
                        ' edge, at x = width - 1 - col.
                        For row = 0 To 3
                            ' cornerRadius runs 3, 1, 0, 0 across the four rows, so 4 + 2 + 1 + 1
                            ' = 8 pixels are filled in each corner. Any exception leaves the
                            ' corners as far as they got.
                            For col = cornerRadius To 0 Step -1
                                ImageGallery.FormTopLeftBorder.SetPixel(col, row, fillColor)
                                ImageGallery.FormTopRightBorder.SetPixel(ImageGallery.FormTopRightBorder.Width - 1 - col, row, fillColor)
                            Next
                            If cornerRadius = 3 Then
                                cornerRadius = 1
                            Else
                                cornerRadius = 0
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If
            ' A fully transparent pixel at (8,3) of the first panel layout image selects the small
            ' device-ready image.
            If Not customSkinScaled AndAlso ImageGallery.PanelLayout(0).GetPixel(8, 3).A = 0 Then
                ImageGallery.DeviceReady(0) = ImageGallery.DeviceReadySmall
            End If
        End Sub

        ''' <summary>
        ''' True only when a playing-track element exists and its parent is the progress bar
        ''' element.
        ''' </summary>
        Public Shared ReadOnly Property IsPlayingTrackTextOverlapProgressBar() As Boolean
            Get
                Return ControlElements(SkinElementType.PlayingTrack) IsNot Nothing AndAlso _
                    ControlElements(SkinElementType.PlayingTrack).Parent = SkinElementType.ProgressBar
            End Get
        End Property

        ''' <summary>
        ''' The top pane uses PlayerTopFlat when it defines a background, and every other dock uses
        ''' PlayerFlat. A missing display panel colour is derived from the player background by a
        ''' -0.075 brightness adjustment, separately for each of the two background values.
        ''' </summary>
        Private Shared Sub SetMainPlayerColors(dock As WindowDock)
            Colors.Player = If(dock = WindowDock.TopPane AndAlso Not Colors.PlayerTopFlat.Background.BackColor.IsEmpty, Colors.PlayerTopFlat, Colors.PlayerFlat)
            If Colors.Player.DisplayPanel.BackColor.IsEmpty Then
                Colors.Player.DisplayPanel.BackColor = ColorElement.GetBrightnessAdjustedColor(Colors.Player.Background.BackColor, -0.075F)
                Colors.Player.DisplayPanel.BackColor2 = ColorElement.GetBrightnessAdjustedColor(Colors.Player.Background.BackColor2, -0.075F)
            End If
        End Sub
    End Class
End Namespace
