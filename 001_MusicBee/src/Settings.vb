' Loads and saves the application's user-interface settings as shared fields, reading through a
' SettingsReader and writing through an XmlSettingsWriter under fixed key names. The outer
' LoadSettings and SaveSettings handle the general options. In the full case they pass the same
' reader or writer to nested classes for hot keys and toolbar buttons, confirmations, navigator
' search, sort mappings and highlighting rules. Save methods mostly mirror their Load
' counterparts, often inverting booleans or turning enums into names or integers on the way, so a
' key renamed on one side must be renamed on the other. All state lives in shared fields,
' including arrays and lists pushed into TrackComparer, Toolbar and ResourceHub, so a reload
' overwrites what other code reads.
Imports System.Text
Imports MusicBee.Media

''' <summary>
''' Holds the general options as shared fields; the nested classes hold the skin, sort, search, hot
''' key, toolbar, confirmation and highlighting state.
''' </summary>
Friend NotInheritable Class Settings

    Public Shared Language As String
    Public Shared GuiFont As Font
    Public Shared ShowSplashScreen As Boolean
    Public Shared StartMinimised As Boolean
    Public Shared MinimiseTo As TrayMinimiseTarget
    Public Shared AlwaysShowTrayIcon As Boolean
    Public Shared TraySingleClickAction As ApplicationCommand
    Public Shared TrayDoubleClickAction As ApplicationCommand
    Public Shared MouseSpeedAdjust As Integer
    Public Shared DisableInPlaceEditing As Boolean
    Public Shared RetagOnDrop As Boolean
    Public Shared LyricsFloating As Boolean
    Public Shared ArtistPicRotationEnabled As Boolean
    Public Shared CoverArtEnabled As Boolean
    Public Shared AutoMinimiseForm As Boolean
    Public Shared NowPlayingTitleBarEnabled As Boolean
    Public Shared NowPlayingTitleFormat As NamingTemplate
    Public Shared RowPadding As Priority2
    Public Shared AutoFitColumns As Boolean
    Public Shared ShowOvrAsTab As Boolean
    Public Shared LockLayout As Boolean
    Public Shared SyncPlaySelect As Boolean
    Public Shared PlayerShowRemaining As Boolean
    Public Shared ArtistPicCircle As Boolean
    Public Shared DisableRowAutoSelect As Boolean
    Public Shared DisableGradientColors As Boolean

    ''' <summary>
    ''' With SaveFlags.SkinOnly only the skin name and borders are read, and they are applied only
    ''' if the skin file exists; any other flag value reads every general key and then each nested
    ''' section in a set order.
    ''' </summary>
    Public Shared Sub LoadSettings(reader As SettingsReader, flags As SaveFlags)
        Dim index As Integer
        Dim skin As String
        Dim skinIndex As Integer
        If flags = SaveFlags.SkinOnly Then
            skin = reader.ReadString("GUI_Skin")
            ' A leading backslash marks a skin kept under AppDataFolder's Skins folder rather than
            ' the program's SkinsFolder, the same convention ResolveSkinFolder uses. It is
            ' stripped so both places can be probed with the bare name, and put back only when the
            ' AppData copy is the one found.
            If skin.StartsWith("\") Then
                skin = skin.Substring(1)
            End If
            ' SkinsFolder is checked first, so a skin present in both places is taken from there
            ' and keeps a name without the backslash.
            Dim exists As Boolean = FileServices.FileServices.FileService.Exists(TempFiles.ResolveFile(AppEnvironment.SkinsFolder, skin))
            If Not exists Then
                exists = FileServices.FileServices.FileService.Exists(TempFiles.ResolveFile(AppEnvironment.AppDataFolder, "Skins", skin))
                If exists Then
                    skin = "\" & skin
                End If
            End If
            If exists Then
                Dim borders As Boolean = reader.ReadBoolean("GUI_Borders")
                ' Example: a stored "dark.xml" against a current "Dark.xml" with unchanged borders
                ' compares equal ignoring case, so nothing changes; a different name or a changed
                ' borders value sets SettingsLoader.ReservedFlag and switches the skin.
                If String.Compare(skin, SkinSettings.CurrentSkin, StringComparison.OrdinalIgnoreCase) <> 0 OrElse borders <> SkinSettings.Borders Then
                    SettingsLoader.ReservedFlag = True
                    SkinSettings.CurrentSkin = skin
                    SkinSettings.Borders = borders
                    ' Only an already-set active skin folder is recomputed from the new skin file
                    ' through FindMatchingSkin; an empty one stays empty. The Return leaves at the
                    ' point where the method would end anyway.
                    If Not SkinSettings.ActiveSkinFolder.IsEmpty() Then
                        SkinSettings.ActiveSkinFolder = SkinSettings.FindMatchingSkin(SkinSettings.GetCurrentSkinFolder())
                        Return
                    End If
                End If
            End If
        Else
            GuiFont = reader.ReadFont("GUI_Font")
            SkinSettings.Borders = reader.ReadBoolean("GUI_Borders")
            ' Files without GUI_UseLightDark hold one skin under the older single keys. These fill
            ' slot 0, and slots 1 and 2 get start times of 7 and 19 hours, while UseLightDark
            ' keeps whatever value it already had.
            If Not reader.HasKey("GUI_UseLightDark") Then
                SkinSettings.SkinByTime(0) = reader.ReadString("GUI_Skin")
                SkinSettings.CustomBackgrounds(0) = reader.ReadPath("GUI_CustomBackground")
                SkinSettings.CustomBackgroundEnabled(0) = reader.ReadBoolean("GUI_PreferCustomBackground")
                SkinSettings.StartTimes(1) = TimeSpan.FromHours(7)
                SkinSettings.StartTimes(2) = TimeSpan.FromHours(19)
            Else
                SkinSettings.UseLightDark = reader.ReadBoolean("GUI_UseLightDark")
                ' Files that have the key hold three slots, each with a skin name, a start time in
                ' whole minutes, a background flag and a background path.
                For index = 0 To 2
                    SkinSettings.SkinByTime(index) = reader.ReadString("GUI_Skin_" & index)
                    SkinSettings.StartTimes(index) = TimeSpan.FromMinutes(reader.ReadInteger("GUI_StartTime_" & index))
                    SkinSettings.CustomBackgroundEnabled(index) = reader.ReadBoolean("GUI_CustomBackgroundEnabled_" & index)
                    SkinSettings.CustomBackgrounds(index) = reader.ReadPath("GUI_CustomBackground_" & index)
                Next
            End If
            ' Slot 0 is used when light/dark switching is off. Otherwise slot 1 covers the span
            ' from StartTimes(1) up to StartTimes(2) and slot 2 the rest of the day. With 07:00
            ' and 19:00, a load at 06:30 or 20:00 picks slot 2 and one at 12:00 picks slot 1.
            ' StartTimes(0) plays no part, and the choice is made once, at load time.
            If Not SkinSettings.UseLightDark Then
                skinIndex = 0
            ElseIf DateTime.Now.TimeOfDay < SkinSettings.StartTimes(1) OrElse DateTime.Now.TimeOfDay >= SkinSettings.StartTimes(2) Then
                skinIndex = 2
            Else
                skinIndex = 1
            End If
            SkinSettings.CurrentSkin = SkinSettings.SkinByTime(skinIndex)
            ' The slot's custom background path becomes the active skin folder only when that slot
            ' enables it; otherwise ActiveSkinFolder keeps its previous value.
            If SkinSettings.CustomBackgroundEnabled(skinIndex) Then
                SkinSettings.ActiveSkinFolder = SkinSettings.CustomBackgrounds(skinIndex)
            End If
            ' BordersActive starts out equal to the stored borders choice.
            SkinSettings.BordersActive = SkinSettings.Borders
            ShowSplashScreen = reader.ReadBoolean("SystemShowSplashScreen")
            StartMinimised = reader.ReadBoolean("SystemStartMinimised")
            ' MinimiseTo and RowPadding are stored as integers and cast straight back to their
            ' enums, while the tray actions are stored by enum name and parsed with ReadEnum.
            MinimiseTo = CType(reader.ReadInteger("SystemMinimiseTo"), TrayMinimiseTarget)
            AlwaysShowTrayIcon = reader.ReadBoolean("SystemAlwaysShowTrayIcon")
            TrayDoubleClickAction = CType(reader.ReadEnum("SystemTrayDoubleClickAction", GetType(ApplicationCommand)), ApplicationCommand)
            TraySingleClickAction = CType(reader.ReadEnum("SystemTraySingleClickAction", GetType(ApplicationCommand)), ApplicationCommand)
            MouseSpeedAdjust = reader.ReadInteger("GUI_MouseSpeedAdjust")
            DisableInPlaceEditing = reader.ReadBoolean("NavigatorDisableInPlaceEditing")
            RetagOnDrop = reader.ReadBoolean("GUI_RetagOnDrop")
            LyricsFloating = reader.ReadBoolean("GUI_LyricsFloating")
            ' The stored keys record a lock, so the enabled flags are their negation; SaveSettings
            ' negates again on the way out.
            ArtistPicRotationEnabled = Not reader.ReadBoolean("GUI_LockArtistPicRotation")
            CoverArtEnabled = Not reader.ReadBoolean("SystemLockCoverArt")
            AutoMinimiseForm = reader.ReadBoolean("FormAutoMinimise")
            NowPlayingTitleBarEnabled = reader.ReadBoolean("FormNowPlayingTitleBarEnabled")
            ' The naming template is built from the tag values read at
            ' FormNowPlayingTitleBar.NamingRule, below the element SaveSettings writes from the
            ' template's nodes.
            NowPlayingTitleFormat = New NamingTemplate(reader.ReadTagValues("FormNowPlayingTitleBar.NamingRule"))
            ShowOvrAsTab = reader.ReadBoolean("GUI_ShowOvrAsTab")
            AutoFitColumns = reader.ReadBoolean("SystemAutoFitColumns")
            LockLayout = reader.ReadBoolean("GUI_LockLayout")
            RowPadding = CType(reader.ReadInteger("GUI_RowPadding"), Priority2)
            SkinSettings.NarrowScrollBar = reader.ReadBoolean("GUI_NarrowScrB")
            ' While an active skin folder is set, the circular artist picture is turned off and
            ' the stored value is not read at all, so unless something else changes it a later
            ' save writes False.
            If Not SkinSettings.ActiveSkinFolder.IsEmpty() Then
                ArtistPicCircle = False
            Else
                ArtistPicCircle = reader.ReadBoolean("GUI_ArtistPicCircle")
            End If
            SyncPlaySelect = reader.ReadBoolean("GUI_SyncPlaySelect")
            PlayerShowRemaining = reader.ReadBoolean("FormPlayerShowRemaining")
            DisableRowAutoSelect = reader.ReadBoolean("GUI_DisableRowAutoSelect")
            DisableGradientColors = reader.ReadBoolean("GUI_DisableGradientColors")
            ' Bindings are reset before LoadHotKeys, which only adds bindings or loads the
            ' defaults, so each load starts from the reset state.
            KeyBindings.Reset()
            ' The nested sections load in this order; HotKeySettings also rebuilds the toolbar
            ' button list and the tag code cache.
            HotKeySettings.LoadHotKeys(reader)
            Confirmations.LoadConfirmations(reader)
            NavigatorSettings.LoadNavigatorSettings(reader)
            SortMappingSettings.LoadSortSettings(reader)
            HighlightingRules.LoadHighlightingRules(reader)
        End If
    End Sub

    ''' <summary>
    ''' The skin name and borders are always written, and they are all that a SkinOnly load reads;
    ''' every other key is written only for SaveFlags.Full and must match the name LoadSettings
    ''' reads.
    ''' </summary>
    Public Shared Sub SaveSettings(writer As XmlSettingsWriter, flags As SaveFlags)
        writer.WriteElement("GUI_Skin", SkinSettings.CurrentSkin)
        writer.WriteElement("GUI_Borders", SkinSettings.Borders)
        If flags = SaveFlags.Full Then
            writer.WriteElement("GUI_UseLightDark", SkinSettings.UseLightDark)
            For index As Integer = 0 To 2
                writer.WriteElement("GUI_Skin_" & index, SkinSettings.SkinByTime(index))
                ' Start times are stored as whole minutes, so 7 hours is written as 420 and read
                ' back through TimeSpan.FromMinutes; CInt rounds away any seconds.
                writer.WriteElement("GUI_StartTime_" & index, CInt(SkinSettings.StartTimes(index).TotalMinutes))
                writer.WriteElement("GUI_CustomBackgroundEnabled_" & index, SkinSettings.CustomBackgroundEnabled(index))
                writer.WriteOptionalPath("GUI_CustomBackground_" & index, SkinSettings.CustomBackgrounds(index))
            Next
            writer.WriteElement("GUI_Font", GuiFont)
            writer.WriteElement("SystemLanguage", Language)
            writer.WriteElement("SystemShowSplashScreen", ShowSplashScreen)
            writer.WriteElement("SystemStartMinimised", StartMinimised)
            writer.WriteElement("SystemMinimiseTo", CInt(MinimiseTo))
            writer.WriteElement("SystemAlwaysShowTrayIcon", AlwaysShowTrayIcon)
            ' Tray actions are written as enum names, which LoadSettings parses back with
            ' ReadEnum.
            writer.WriteElement("SystemTrayDoubleClickAction", TrayDoubleClickAction.ToString())
            writer.WriteElement("SystemTraySingleClickAction", TraySingleClickAction.ToString())
            writer.WriteElement("GUI_MouseSpeedAdjust", MouseSpeedAdjust)
            writer.WriteElement("NavigatorDisableInPlaceEditing", DisableInPlaceEditing)
            writer.WriteElement("GUI_RetagOnDrop", RetagOnDrop)
            writer.WriteElement("GUI_LyricsFloating", LyricsFloating)
            ' Written negated to match the lock-style keys that LoadSettings negates on reading.
            writer.WriteElement("GUI_LockArtistPicRotation", Not ArtistPicRotationEnabled)
            writer.WriteElement("SystemLockCoverArt", Not CoverArtEnabled)
            writer.WriteElement("FormAutoMinimise", AutoMinimiseForm)
            writer.WriteElement("FormNowPlayingTitleBarEnabled", NowPlayingTitleBarEnabled)
            writer.WriteElement("FormNowPlayingTitleBar", CType(NowPlayingTitleFormat.Nodes, IList(Of TagValue)))
            writer.WriteElement("GUI_ShowOvrAsTab", ShowOvrAsTab)
            writer.WriteElement("SystemAutoFitColumns", AutoFitColumns)
            writer.WriteElement("GUI_RowPadding", CInt(RowPadding))
            writer.WriteElement("GUI_NarrowScrB", SkinSettings.NarrowScrollBar)
            writer.WriteElement("GUI_LockLayout", LockLayout)
            writer.WriteElement("GUI_ArtistPicCircle", ArtistPicCircle)
            writer.WriteElement("GUI_SyncPlaySelect", SyncPlaySelect)
            writer.WriteElement("FormPlayerShowRemaining", PlayerShowRemaining)
            writer.WriteElement("GUI_DisableRowAutoSelect", DisableRowAutoSelect)
            writer.WriteElement("GUI_DisableGradientColors", DisableGradientColors)
            ' The nested sections save in the same order they load, after all general keys.
            HotKeySettings.SaveHotKeys(writer)
            Confirmations.SaveConfirmations(writer)
            NavigatorSettings.SaveNavigatorSettings(writer)
            SortMappingSettings.SaveSortSettings(writer)
            HighlightingRules.SaveHighlightingRules(writer)
        End If
    End Sub

    ''' <summary>
    ''' Holds the skin state shared by loading, saving and display code. The three-slot arrays use
    ''' index 0 for the single skin and indexes 1 and 2 for the two timed skins LoadSettings chooses
    ''' between.
    ''' </summary>
    Public NotInheritable Class SkinSettings

        Public Shared CurrentSkin As String
        ''' <summary>
        ''' Empty means no active folder; LoadSettings tests this to decide whether to recompute it
        ''' on a skin change and whether to read the circle-picture option.
        ''' </summary>
        Public Shared ActiveSkinFolder As FilePath2
        Public Shared UseLightDark As Boolean
        Public Shared Borders As Boolean
        Public Shared BordersActive As Boolean
        Public Shared NarrowScrollBar As Boolean
        Public Shared ReservedFlag As Boolean
        Public Shared ScrollBarOffset As Integer
        ''' <summary>
        ''' ReadOnly fixes the array objects, not their contents; each array has three entries,
        ''' indexes 0 to 2.
        ''' </summary>
        Public Shared ReadOnly SkinByTime(2) As String
        Public Shared ReadOnly StartTimes(2) As TimeSpan
        Public Shared ReadOnly CustomBackgroundEnabled(2) As Boolean
        Public Shared ReadOnly CustomBackgrounds(2) As FilePath2

        Public Shared Function GetCurrentSkinFolder() As FilePath2
            Return ResolveSkinFolder(CurrentSkin)
        End Function

        ''' <summary>
        ''' A name starting with a backslash resolves under AppDataFolder and Skins with the
        ''' backslash removed, so "\Blue.xml" becomes "Blue.xml" there; any other name resolves
        ''' under SkinsFolder. The name must not be Nothing, since StartsWith is called on it.
        ''' </summary>
        Public Shared Function ResolveSkinFolder(skinName As String) As FilePath2
            Dim folder As FilePath2
            If Not skinName.StartsWith("\") Then
                folder = TempFiles.ResolveFile(AppEnvironment.SkinsFolder, skinName)
            Else
                folder = TempFiles.ResolveFile(AppEnvironment.AppDataFolder, "Skins", skinName.Substring(1))
            End If
            Return folder
        End Function

        ''' <summary>
        ''' Scans only the image files directly inside the skin file's folder. An image whose base
        ''' name equals the skin's base name, ignoring case, is returned at once. Otherwise an image
        ''' named after the folder is kept as the fallback, the last one found if several match, and
        ''' Empty is returned when neither exists. For Skins\Blue\Night.xml, Night.png wins, and
        ''' Blue.jpg is used only when no Night image is found.
        ''' </summary>
        Public Shared Function FindMatchingSkin(skinFile As FilePath2) As FilePath2
            Dim fallback As FilePath2
            Dim fileName As String
            Dim folder As FolderPath = skinFile.GetDirectory()
            Dim folderName As String = folder.GetFileName()
            Dim skinName As String = skinFile.GetNameWithoutExtension()
            fallback = FilePath2.Empty
            For Each file As FilePath2 In FileServices.FileServices.FileSearch.GetFiles(folder, Nothing, FileServices.SearchOption.TopDirectoryOnly, False)
                If TagReader.IsImageFile(file) Then
                    fileName = file.GetNameWithoutExtension()
                    If String.Compare(fileName, skinName, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return file
                    End If
                    If String.Compare(fileName, folderName, StringComparison.OrdinalIgnoreCase) = 0 Then
                        fallback = file
                    End If
                End If
            Next
            Return fallback
        End Function

        ''' <summary>
        ''' Both scrollbar sizes are the system metric reduced by ScrollBarOffset, e.g. a 17-pixel
        ''' metric with an offset of 5 gives 12.
        ''' </summary>
        Public Shared Function ScaledHorizontalScrollBarHeight() As Integer
            Return SystemInformation.HorizontalScrollBarHeight - ScrollBarOffset
        End Function

        Public Shared Function ScaledVerticalScrollBarWidth() As Integer
            Return SystemInformation.VerticalScrollBarWidth - ScrollBarOffset
        End Function

    End Class

    ''' <summary>
    ''' Links sort settings with TrackComparer: loading pushes mappings and prefix tables into it,
    ''' and saving reads the mappings back from it.
    ''' </summary>
    Public NotInheritable Class SortMappingSettings

        Public Shared IgnoreArtistPrefixes As Boolean
        Private Shared _ignorePrefixFields As List(Of TagCode)
        Public Shared DisableSortAsTags As Boolean
        Private Shared _ignoreArtistPrefixList As List(Of String)

        ''' <summary>
        ''' The parsePairs lambda reads the key held in keyName and leaves its result in pairs, so
        ''' each call must set keyName first and consume pairs before the next call overwrites it.
        ''' </summary>
        Public Shared Sub LoadSortSettings(reader As SettingsReader)
            Dim keyName As String
            Dim pairs As KeyValuePair(Of String, String)()
            Dim parsePairs As MethodInvoker =
                Sub()
                    Dim text As String = reader.ReadString(keyName)
                    ' A missing or empty value gives a zero-length array rather than Nothing, so
                    ' every TrackComparer setter below receives an array.
                    If String.IsNullOrEmpty(text) Then
                        pairs = New KeyValuePair(Of String, String)(-1) {}
                        Return
                    End If
                    ' Entries are separated by ChrW(1). When that yields a single part, the text
                    ' is split again on the null character, the one element a new Char(0) array
                    ' holds.
                    Dim parts As String() = text.Split(ChrW(1))
                    If parts.Length = 1 Then
                        parts = text.Split(New Char(0) {})
                    End If
                    ' Parts pair up in order as key then value, and an odd trailing part is
                    ' dropped. With ChrW(1) between items, "A a B b" gives 4 parts and the pairs
                    ' (A,a) and (B,b). "A a B" gives 3 parts and 3 \ 2 = 1 pair, and text with no
                    ' separator gives 1 part and no pairs.
                    pairs = New KeyValuePair(Of String, String)(parts.Length \ 2 - 1) {}
                    For i As Integer = 0 To pairs.Length - 1
                        pairs(i) = New KeyValuePair(Of String, String)(parts(i * 2), parts(i * 2 + 1))
                    Next
                End Sub
            DisableSortAsTags = reader.ReadBoolean("DisableSortAsTags")
            ' NoSortMappingSaved is True only when the file has no ArtistSortMapping key at all,
            ' which differs from an empty stored mapping.
            AppEnvironment.NoSortMappingSaved = Not reader.HasKey("ArtistSortMapping")
            keyName = "ArtistSortMapping"
            parsePairs.Invoke()
            TrackComparer.SetArtistSortMapping(pairs)
            keyName = "AlbumSortMapping"
            parsePairs.Invoke()
            TrackComparer.SetAlbumSortMapping(pairs)
            TrackComparer.SetSortMapping(TagCode.None, Nothing)
            Dim tag As TagCode
            ' Each tag listed under SortMappingKeys has its pairs under a key built from its
            ' numeric code, e.g. code 12 reads SortMappingValues12, matching what SaveSortSettings
            ' writes.
            Dim keys As List(Of TagCode) = reader.ReadTagCodeList("SortMappingKeys.int")
            For Each tag In keys
                keyName = "SortMappingValues" & CInt(tag)
                parsePairs.Invoke()
                TrackComparer.SetSortMapping(tag, pairs)
            Next
            ' IgnoreArtistPrefixes is read before the two setters below because both consult it.
            IgnoreArtistPrefixes = reader.ReadBoolean("TagIgnoreArtistPrefixes")
            SetIgnoreArtistPrefixList(reader.ReadStringList("TagSortingIgnoreArtistPrefixList.string"))
            SetIgnorePrefixFields(reader.ReadTagCodeList("TagSortingIgnorePrefixFields.int"))
        End Sub

        ''' <summary>
        ''' Mirrors LoadSortSettings: serializePairs writes pairs under keyName, so both are set
        ''' before each call.
        ''' </summary>
        Public Shared Sub SaveSortSettings(writer As XmlSettingsWriter)
            Dim pairs As KeyValuePair(Of String, String)()
            Dim keyName As String
            Dim serializePairs As MethodInvoker =
                Sub()
                    Dim builder As New StringBuilder(8192)
                    ' Keys and values are joined with ChrW(1) and the trailing separator is cut
                    ' off, so two pairs give K1, V1, K2 and V2 with three separators. An empty
                    ' array writes an empty string, which LoadSortSettings reads back as no pairs.
                    If pairs.Length > 0 Then
                        For i As Integer = 0 To pairs.Length - 1
                            builder.Append(pairs(i).Key)
                            builder.Append(ChrW(1))
                            builder.Append(pairs(i).Value)
                            builder.Append(ChrW(1))
                        Next
                        builder.Length -= 1
                    End If
                    writer.WriteElement(keyName, builder.ToString())
                End Sub
            keyName = "ArtistSortMapping"
            pairs = TrackComparer.GetArtistSortMapping(Nothing)
            serializePairs.Invoke()
            keyName = "AlbumSortMapping"
            pairs = TrackComparer.GetAlbumSortMapping()
            serializePairs.Invoke()
            Dim mappings As List(Of KeyValuePair(Of TagCode, KeyValuePair(Of String, String)())) = TrackComparer.GetSortMappings()
            Dim keys As New List(Of TagCode)()
            For Each mapping As KeyValuePair(Of TagCode, KeyValuePair(Of String, String)()) In mappings
                keys.Add(mapping.Key)
                keyName = "SortMappingValues" & CInt(mapping.Key)
                pairs = mapping.Value
                serializePairs.Invoke()
            Next
            writer.WriteElement("DisableSortAsTags", DisableSortAsTags)
            ' The key list is written after the values it indexes; LoadSortSettings reads it first
            ' to learn which SortMappingValues keys to look up.
            writer.WriteElement("SortMappingKeys", CType(keys, IList(Of TagCode)), True)
            writer.WriteElement("TagIgnoreArtistPrefixes", IgnoreArtistPrefixes)
            writer.WriteElement("TagSortingIgnoreArtistPrefixList", CType(GetIgnoreArtistPrefixList(), IList(Of String)))
            writer.WriteElement("TagSortingIgnorePrefixFields", CType(GetIgnorePrefixFields(), IList(Of TagCode)), True)
        End Sub

        Public Shared Sub ResetSortCache()
            SettingsLoader.SaveSettings(Nothing)
        End Sub

        Public Shared Function GetIgnoreArtistPrefixList() As List(Of String)
            Return _ignoreArtistPrefixList
        End Function

        ''' <summary>
        ''' Stores the list and rebuilds TrackComparer's prefix tables from it.
        ''' INITIAL_ARTIST_PREFIXES keeps the list's order, with letter-led prefixes as given and
        ''' the others trimmed at the end. Each entry needs at least one character, since Chars(0)
        ''' is read.
        ''' </summary>
        Public Shared Sub SetIgnoreArtistPrefixList(prefixes As List(Of String))
            _ignoreArtistPrefixList = prefixes
            TrackComparer.INITIAL_ARTIST_PREFIXES = New String(_ignoreArtistPrefixList.Count - 1) {}
            Dim singleLetters As String = Nothing
            Dim topLevels As New List(Of String)()
            ' Walking backwards still fills INITIAL_ARTIST_PREFIXES by index, so only topLevels
            ' and singleLetters come out reversed. For {"The ", "' ", "Dj "}, topLevels becomes
            ' {"Dj ", "The "} and singleLetters becomes "'".
            For i As Integer = _ignoreArtistPrefixList.Count - 1 To 0 Step -1
                Dim prefix As String = _ignoreArtistPrefixList(i)
                If Char.IsLetter(prefix.Chars(0)) Then
                    topLevels.Add(prefix)
                    TrackComparer.INITIAL_ARTIST_PREFIXES(i) = prefix
                Else
                    prefix = prefix.TrimEnd()
                    TrackComparer.INITIAL_ARTIST_PREFIXES(i) = prefix
                    ' A non-letter prefix that trims to one character, such as "' " becoming "'",
                    ' goes into the singleLetters string instead of the top-level list.
                    If prefix.Length = 1 Then
                        singleLetters &= prefix
                    Else
                        topLevels.Add(prefix)
                    End If
                End If
            Next
            ' An empty list falls back to the single prefix "The ".
            If TrackComparer.INITIAL_ARTIST_PREFIXES.Length = 0 Then
                TrackComparer.INITIAL_ARTIST_PREFIXES = New String() {"The "}
            End If
            ' With prefix ignoring off, the top-level and single-letter tables are emptied while
            ' INITIAL_ARTIST_PREFIXES stays filled; the prefix cache is reset in both cases.
            If Not IgnoreArtistPrefixes Then
                TrackComparer.TOP_LEVEL_INITIAL_ARTIST_PREFIXES = New String(-1) {}
                TrackComparer.SINGLE_LETTER_INITIAL_ARTIST_PREFIXES = Nothing
            Else
                TrackComparer.TOP_LEVEL_INITIAL_ARTIST_PREFIXES = topLevels.ToArray()
                TrackComparer.SINGLE_LETTER_INITIAL_ARTIST_PREFIXES = singleLetters
            End If
            TrackComparer.ResetPrefixCache()
        End Sub

        Public Shared Function GetIgnorePrefixFields() As List(Of TagCode)
            Return _ignorePrefixFields
        End Function

        ''' <summary>
        ''' Rebuilds the per-tag flag map. All flags are cleared, then set by each field's numeric
        ''' code only when IgnoreArtistPrefixes is on, so with it off every flag is False. Each code
        ''' must be below the map's length.
        ''' </summary>
        Public Shared Sub SetIgnorePrefixFields(fields As List(Of TagCode))
            _ignorePrefixFields = fields
            Array.Clear(TrackComparer.MAP_IGNORE_PREFIXES, 0, TrackComparer.MAP_IGNORE_PREFIXES.Length)
            If IgnoreArtistPrefixes Then
                For Each field As TagCode In fields
                    TrackComparer.MAP_IGNORE_PREFIXES(CInt(field)) = True
                Next
            End If
        End Sub

    End Class

    Public NotInheritable Class NavigatorSettings

        Public Shared SearchSpecific As Boolean
        Public Shared QuickSearchFields As TagCode()
        Public Shared SearchUrl As Boolean
        Public Shared AutoCloseCustomSearch As Boolean
        Public Shared FilterResults As Boolean
        ''' <summary>
        ''' Six flags, of which only indexes 1 and 2 are loaded and saved here.
        ''' </summary>
        Public Shared ReadOnly SearchShowFlags(5) As Boolean

        Public Shared Sub LoadNavigatorSettings(reader As SettingsReader)
            SearchSpecific = reader.ReadBoolean("NavigatorSearchSpecific")
            ' Quick search fields are stored as byte codes, one per TagCode; an empty list gives
            ' an empty array and leaves SearchSpecific as read.
            Dim fieldCodes As List(Of Byte) = reader.ReadByteList("NavigatorQuickSearchFields.unsignedByte")
            Dim fields As List(Of TagCode)
            If fieldCodes.Count = 0 Then
                QuickSearchFields = New TagCode(-1) {}
            Else
                ' A non-empty field list in a file without the NavigatorSearchSpecific key is
                ' treated as specific search, overriding the value just read.
                If Not reader.HasKey("NavigatorSearchSpecific") Then
                    SearchSpecific = True
                End If
                fields = New List(Of TagCode)()
                For Each code As Byte In fieldCodes
                    Dim field As TagCode = CType(code, TagCode)
                    fields.Add(field)
                    ' Lyrics in the field list while specific search is on enables lyrics search
                    ' in TrackLibrary; nothing here turns it back off.
                    If field = TagCode.Lyrics AndAlso SearchSpecific Then
                        TrackLibrary.LyricsSearchEnabled = True
                    End If
                Next
                QuickSearchFields = fields.ToArray()
            End If
            SearchUrl = reader.ReadBoolean("NavigatorSearchUrl")
            SearchShowFlags(1) = reader.ReadBoolean("NavigatorSearchShowAlbum")
            SearchShowFlags(2) = reader.ReadBoolean("NavigatorSearchShowArtworkAlbum")
            AutoCloseCustomSearch = reader.ReadBoolean("CustSearchAutoClose")
            FilterResults = reader.ReadBoolean("SearchFilterResults")
        End Sub

        Public Shared Sub SaveNavigatorSettings(writer As XmlSettingsWriter)
            writer.WriteElement("NavigatorSearchSpecific", SearchSpecific)
            ' Written as a TagCode list, which LoadNavigatorSettings reads back as a byte list.
            writer.WriteElement("NavigatorQuickSearchFields", CType(New List(Of TagCode)(QuickSearchFields), IList(Of TagCode)), False)
            writer.WriteElement("NavigatorSearchUrl", SearchUrl)
            writer.WriteElement("NavigatorSearchShowAlbum", SearchShowFlags(1))
            writer.WriteElement("NavigatorSearchShowArtworkAlbum", SearchShowFlags(2))
            writer.WriteElement("CustSearchAutoClose", AutoCloseCustomSearch)
            writer.WriteElement("SearchFilterResults", FilterResults)
        End Sub

    End Class

    Public NotInheritable Class HotKeySettings

        Public Shared MouseX1Command As ApplicationCommand
        Public Shared MouseX2Command As ApplicationCommand

        ''' <summary>
        ''' Reads key bindings, then toolbar buttons, then the two mouse button commands; with no
        ''' KeyCommandPair nodes at all, the default bindings load instead.
        ''' </summary>
        Public Shared Sub LoadHotKeys(reader As SettingsReader)
            Dim command As ApplicationCommand
            Dim keyNode As List(Of StringPair)
            Dim keyCommand As ApplicationCommand
            Dim tagIndex As Integer
            Dim buttonNode As List(Of StringPair)
            Dim label As String
            Dim keyNodes As List(Of List(Of StringPair)) = reader.ReadNodes("HotKeys.KeyCommandPair")
            Dim otherItems As List(Of CommandItem)
            Dim keyEnum As [Enum]
            Dim commandValue As Integer
            Dim buttonEnum As [Enum]
            Dim buttonNodes As List(Of List(Of StringPair))
            If keyNodes.Count = 0 Then
                KeyBindings.LoadDefaults()
            Else
                For Each keyNode In keyNodes
                    ' A command stored by name parses through ReadEnum. When that gives Nothing,
                    ' the value is read as an integer and kept only if negative, and otherwise it
                    ' stays None. Bindings whose command ends up as None (0) are skipped.
                    keyEnum = reader.ReadEnum("HotKeys.KeyCommandPair.Command", GetType(ApplicationCommand), keyNode)
                    keyCommand = ApplicationCommand.None
                    If keyEnum Is Nothing Then
                        commandValue = reader.ReadInteger("HotKeys.KeyCommandPair.Command", keyNode)
                        If commandValue < 0 Then
                            keyCommand = CType(commandValue, ApplicationCommand)
                        End If
                    Else
                        keyCommand = CType(keyEnum, ApplicationCommand)
                    End If
                    If CInt(keyCommand) <> 0 Then
                        KeyBindings.AddBinding(CType(reader.ReadInteger("HotKeys.KeyCommandPair.Key", keyNode), Keys), reader.ReadBoolean("HotKeys.KeyCommandPair.IsGlobal", keyNode), keyCommand)
                    End If
                Next
            End If
            ' The toolbar list is replaced rather than cleared, so any reference to the old list
            ' still sees the old entries.
            Toolbar.ToolbarButtons = New List(Of CommandItem)()
            otherItems = New List(Of CommandItem)()
            buttonNodes = reader.ReadNodes("HotKeys.CommandLabelPair")
            tagIndex = 0
            For Each buttonNode In buttonNodes
                buttonEnum = reader.ReadEnum("HotKeys.CommandLabelPair.Command", GetType(ApplicationCommand), buttonNode)
                If buttonEnum Is Nothing Then
                    command = CType(reader.ReadInteger("HotKeys.CommandLabelPair.Command", buttonNode), ApplicationCommand)
                Else
                    command = CType(buttonEnum, ApplicationCommand)
                End If
                label = reader.ReadString("HotKeys.CommandLabelPair.Button", buttonNode)
                If CInt(command) <> 0 Then
                    ' An entry counts only with a non-zero command and either a label or the
                    ' separator command; SaveHotKeys applies the same label test.
                    If Not String.IsNullOrEmpty(label) OrElse command = ApplicationCommand.ViewToolbarSeparator Then
                        ' Commands from 32768 up carry a tag: the tag code is the command minus
                        ' 32768, so 32773 gives tag code 5, stored in TagCodeCache.TagCodes in
                        ' file order. Those buttons enter the list directly, while the rest wait
                        ' in otherItems and are appended afterwards, so tag buttons come first
                        ' after a load.
                        If CInt(command) < 32768 Then
                            otherItems.Add(New CommandItem(command, label))
                        Else
                            SettingsHub.TagCodeCache.TagCodes(tagIndex) = CType(CInt(command) - 32768, TagCode)
                            tagIndex += 1
                            Toolbar.ToolbarButtons.Add(New CommandItem(command, label))
                        End If
                    End If
                End If
            Next
            Toolbar.ToolbarButtons.AddRange(otherItems)
            MouseX1Command = CType(reader.ReadEnum("HotkeysMouseX1", GetType(ApplicationCommand)), ApplicationCommand)
            MouseX2Command = CType(reader.ReadEnum("HotkeysMouseX2", GetType(ApplicationCommand)), ApplicationCommand)
        End Sub

        ''' <summary>
        ''' Key bindings and toolbar buttons go inside one HotKeys element, matching the
        ''' HotKeys.KeyCommandPair and HotKeys.CommandLabelPair paths LoadHotKeys reads, with
        ''' commands written by name. The mouse commands are written outside it.
        ''' </summary>
        Public Shared Sub SaveHotKeys(writer As XmlSettingsWriter)
            writer.WriteStartElement("HotKeys")
            Dim binding As KeyBinding
            For Each binding In KeyBindings.GetBindings()
                writer.WriteStartElement("KeyCommandPair")
                writer.WriteElement("Key", CInt(binding.Key))
                writer.WriteElement("Command", binding.Command.ToString())
                writer.WriteElement("IsGlobal", binding.IsGlobal)
                writer.WriteEndElement()
            Next
            For Each item As CommandItem In Toolbar.ToolbarButtons
                If Not String.IsNullOrEmpty(item.DisplayText) OrElse item.Command = ApplicationCommand.ViewToolbarSeparator Then
                    writer.WriteStartElement("CommandLabelPair")
                    writer.WriteElement("Command", item.Command.ToString())
                    writer.WriteElement("Button", item.DisplayText)
                    writer.WriteEndElement()
                End If
            Next
            writer.WriteEndElement()
            writer.WriteElement("HotkeysMouseX1", MouseX1Command.ToString())
            writer.WriteElement("HotkeysMouseX2", MouseX2Command.ToString())
        End Sub

    End Class

    Public NotInheritable Class Toolbar

        Public Shared ToolbarHeight As Integer
        Public Shared ToolbarButtons As List(Of CommandItem)

        ''' <summary>
        ''' A stored height below DisplayScale.BaseUnit is replaced by BaseUnit plus ScaleTable(2).
        ''' </summary>
        Public Shared Sub LoadToolbar(reader As SettingsReader)
            ToolbarHeight = reader.ReadInteger("TB_Height")
            If ToolbarHeight < DisplayScale.BaseUnit Then
                ToolbarHeight = DisplayScale.BaseUnit + DisplayScale.ScaleTable(2)
            End If
        End Sub

        Public Shared Sub SaveToolbar(writer As XmlSettingsWriter)
            writer.WriteElement("TB_Height", ToolbarHeight)
        End Sub

    End Class

    Public NotInheritable Class Confirmations

        Public Shared PermanentDelete As Boolean
        Public Shared PromptDeleteFromPlaylist As Boolean
        Public Shared DisablePermDeleteFromPlaylist As Boolean
        Public Shared PromptForPasteTags As Boolean
        Public Shared CheckDuplicatesInPlaylist As Boolean
        Public Shared AllowDuplicatesInPlaylist As Boolean
        Public Shared CheckDuplicatesInPlayingTracks As Boolean
        Public Shared AllowDuplicatesInPlayingTracks As Boolean
        Public Shared PromptForPictureSaveOptions As Boolean
        Public Shared DefaultFileDeleteOption As ExportResult
        Public Shared DefaultPlaylistFileDelete As ExportResult
        Public Shared PromptMoveFiles As Boolean
        Public Shared PromptWarnMissingTags As Boolean
        Public Shared PromptRemoveDeadLinks As Boolean
        Public Shared PromptShutdown As Boolean

        ''' <summary>
        ''' These key names, including the spellings ConfirmationPromptWarnMisssingTags and
        ''' ConfirmationPromptRemoveDeadLinks2, must match SaveConfirmations exactly or stored
        ''' choices are lost on the next load.
        ''' </summary>
        Public Shared Sub LoadConfirmations(reader As SettingsReader)
            PermanentDelete = reader.ReadBoolean("ConfirmationPermanentDelete")
            PromptDeleteFromPlaylist = reader.ReadBoolean("ConfirmationPromptDeleteFromPlaylist")
            DisablePermDeleteFromPlaylist = reader.ReadBoolean("ConfirmationDisablePermDeleteFromPlaylist")
            ' The stored key records the opposite choice, so it is negated here and again in
            ' SaveConfirmations.
            PromptForPasteTags = Not reader.ReadBoolean("ConfirmationPromptNoPasteTags")
            CheckDuplicatesInPlaylist = reader.ReadBoolean("ConfirmationCheckDuplicatesInPlaylist")
            AllowDuplicatesInPlaylist = reader.ReadBoolean("ConfirmationAllowDuplicatesInPlaylist")
            CheckDuplicatesInPlayingTracks = reader.ReadBoolean("ConfirmationCheckDuplicatesInPlayingTracks")
            AllowDuplicatesInPlayingTracks = reader.ReadBoolean("ConfirmationAllowDuplicatesInPlayingTracks")
            PromptForPictureSaveOptions = reader.ReadBoolean("ConfirmationPromptForPictureSaveOptions")
            ' Both delete options are stored as integers and cast straight back to ExportResult.
            DefaultFileDeleteOption = CType(reader.ReadInteger("ConfirmationDefaultFileDeleteOption"), ExportResult)
            DefaultPlaylistFileDelete = CType(reader.ReadInteger("DefaultPlaylistFileDelete"), ExportResult)
            PromptMoveFiles = reader.ReadBoolean("ConfirmationPromptMoveFiles")
            PromptWarnMissingTags = reader.ReadBoolean("ConfirmationPromptWarnMisssingTags")
            PromptRemoveDeadLinks = reader.ReadBoolean("ConfirmationPromptRemoveDeadLinks2")
            PromptShutdown = reader.ReadBoolean("ConfirmationPromptShutdown")
        End Sub

        Public Shared Sub SaveConfirmations(writer As XmlSettingsWriter)
            writer.WriteElement("ConfirmationPermanentDelete", PermanentDelete)
            writer.WriteElement("ConfirmationPromptDeleteFromPlaylist", PromptDeleteFromPlaylist)
            writer.WriteElement("ConfirmationDisablePermDeleteFromPlaylist", DisablePermDeleteFromPlaylist)
            writer.WriteElement("ConfirmationPromptNoPasteTags", Not PromptForPasteTags)
            writer.WriteElement("ConfirmationCheckDuplicatesInPlaylist", CheckDuplicatesInPlaylist)
            writer.WriteElement("ConfirmationAllowDuplicatesInPlaylist", AllowDuplicatesInPlaylist)
            writer.WriteElement("ConfirmationCheckDuplicatesInPlayingTracks", CheckDuplicatesInPlayingTracks)
            writer.WriteElement("ConfirmationAllowDuplicatesInPlayingTracks", AllowDuplicatesInPlayingTracks)
            writer.WriteElement("ConfirmationPromptForPictureSaveOptions", PromptForPictureSaveOptions)
            writer.WriteElement("ConfirmationDefaultFileDeleteOption", CInt(DefaultFileDeleteOption))
            writer.WriteElement("DefaultPlaylistFileDelete", CInt(DefaultPlaylistFileDelete))
            writer.WriteElement("ConfirmationPromptMoveFiles", PromptMoveFiles)
            writer.WriteElement("ConfirmationPromptWarnMisssingTags", PromptWarnMissingTags)
            writer.WriteElement("ConfirmationPromptRemoveDeadLinks2", PromptRemoveDeadLinks)
            writer.WriteElement("ConfirmationPromptShutdown", PromptShutdown)
        End Sub

    End Class

    Public NotInheritable Class HighlightingRules

        ''' <summary>
        ''' Tag rules and album rules are read through one lambda that builds new lists on each
        ''' call, so the arrays taken after the first call are unaffected by the second.
        ''' </summary>
        Public Shared Sub LoadHighlightingRules(reader As SettingsReader)
            Dim allRules As List(Of SidebarItem)
            Dim includeTextRules As List(Of SidebarItem)
            Dim enabledRules As List(Of SidebarItem)
            Dim sectionName As String
            Dim readRules As MethodInvoker =
                Sub()
                    allRules = New List(Of SidebarItem)()
                    includeTextRules = New List(Of SidebarItem)()
                    enabledRules = New List(Of SidebarItem)()
                    For Each node As List(Of StringPair) In reader.ReadNodes(sectionName)
                        ' Each rule is built from its name, query, icon, ARGB colour and its
                        ' IncludeText and Disabled flags.
                        Dim rule As New SidebarItem(reader.ReadString(sectionName & ".Name", node), reader.ReadQuery(sectionName & ".Query", node, False), reader.ReadString(sectionName & ".Icon", node), Color.FromArgb(reader.ReadInteger(sectionName & ".Colour", node)), reader.ReadBoolean(sectionName & ".IncludeText", node), reader.ReadBoolean(sectionName & ".Disabled", node))
                        allRules.Add(rule)
                        ' An unnamed rule gets "Rule#" plus its 1-based position among all rules
                        ' of the section, disabled ones included, so the third rule read becomes
                        ' "Rule#3".
                        If String.IsNullOrEmpty(rule.Name) Then
                            rule.Name = "Rule#" & allRules.Count
                        End If
                        ' Disabled rules stay only in the full list. Enabled ones go to the
                        ' enabled list, and those that also include text go to the include-text
                        ' list as well.
                        If Not rule.Disabled Then
                            If rule.IncludeText Then
                                includeTextRules.Add(rule)
                            End If
                            enabledRules.Add(rule)
                        End If
                    Next
                End Sub
            sectionName = "TagHighlightingRules.Rule"
            readRules.Invoke()
            ' Tag rules fill the primary and secondary arrays, and _initialized records whether
            ' any enabled tag rule includes text. Album rules fill the tertiary and extra arrays,
            ' and their include-text list is not used.
            ResourceHub._primaryItems = allRules.ToArray()
            ResourceHub._initialized = includeTextRules.Count > 0
            ResourceHub._secondaryItems = enabledRules.ToArray()
            sectionName = "AlbumHighlightingRules.Rule"
            readRules.Invoke()
            ResourceHub._tertiaryItems = allRules.ToArray()
            ResourceHub._extraItems = enabledRules.ToArray()
            ResourceHub._counter = reader.ReadInteger("HR_MaxDisplayCount")
        End Sub

        ''' <summary>
        ''' Each section is written only when it has rules, as one Rule element per rule with the
        ''' colour as an ARGB integer; IncludeText and Disabled are written only when True.
        ''' </summary>
        Public Shared Sub SaveHighlightingRules(writer As XmlSettingsWriter)
            Dim rules As SidebarItem()
            Dim sectionName As String
            Dim writeRules As MethodInvoker =
                Sub()
                    If rules.Length > 0 Then
                        writer.WriteStartElement(sectionName)
                        For Each rule As SidebarItem In rules
                            writer.WriteStartElement("Rule")
                            writer.WriteElement("Name", rule.Name)
                            writer.WriteElement(CStr(Nothing), rule.Query)
                            writer.WriteElement("Icon", rule.Icon)
                            writer.WriteElement("Colour", rule.Colour.ToArgb())
                            If rule.IncludeText Then
                                writer.WriteElement("IncludeText", True)
                            End If
                            If rule.Disabled Then
                                writer.WriteElement("Disabled", True)
                            End If
                            writer.WriteEndElement()
                        Next
                        writer.WriteEndElement()
                    End If
                End Sub
            sectionName = "TagHighlightingRules"
            rules = ResourceHub._primaryItems
            writeRules.Invoke()
            sectionName = "AlbumHighlightingRules"
            rules = ResourceHub._tertiaryItems
            writeRules.Invoke()
            ' The display count is written outside both sections, under the HR_MaxDisplayCount key
            ' LoadHighlightingRules reads.
            writer.WriteElement("HR_MaxDisplayCount", ResourceHub._counter)
        End Sub

    End Class

End Class
