' Keeps interface preferences in shared fields, which Load fills from an ApplicationSettings store
' and Save writes to an XmlStreamWriter. Each nested group (confirmations, search, sort,
' highlighting rules, hotkeys) has its own Load and Save, which the outer pair call after the
' top-level values. Several loads push their results straight into other components:
' MediaFileComparer receives the sort mappings and prefixes, KeyboardHandler the key bindings,
' HighlightingRulesManager the rule arrays, and FileManager a lyrics flag. For a setting to
' survive a save and reload, Load and Save must use matching key names.
Imports System.Text
Imports MusicBee.Media

Namespace Settings
''' <summary>
''' ClassId is read-only and fixed by whichever constructor is used. Flags that a constructor does
''' not take stay False and can still be set afterwards.
''' </summary>
Friend Structure LayoutElement

	Public Sub New(classIdValue as ControlClassId)
		Me.ClassId = classIdValue
	End Sub

	Public Sub New(classIdValue as ControlClassId, overlayValue as Boolean)
		Me.ClassId = classIdValue
		Me.Overlay = overlayValue
	End Sub

	Public Sub New(classIdValue as ControlClassId, headerHiddenValue as Boolean, overlayValue as Boolean, defaultTabValue as Boolean)
		Me.ClassId = classIdValue
		Me.HeaderHidden = headerHiddenValue
		Me.Overlay = overlayValue
		Me.DefaultTab = defaultTabValue
	End Sub
	
	Public ReadOnly ClassId as ControlClassId
	Public HeaderHidden as Boolean
	Public Overlay as Boolean
	Public DefaultTab as Boolean
End structure

Friend Class GuiSettings
	
	Public Shared Language as String
	Public Const DefaultSkinFilename as String = "MusicBee3.xmlc"
	Public Shared SkinFilename as String
	Public Shared UseNativeWindowBorders as Boolean
	Public Shared EffectiveUseNativeWindowBorders as Boolean
	Public Const AllowTabsInUnskinnedHeader as Boolean = False
	Public Shared DefaultFont as Font
	Public Shared ShowSplashScreen as Boolean
	Public Shared StartMinimised as Boolean
	Public Shared MinimiseTo as ApplicationWindowType
	Public Shared AlwaysShowTrayIcon as Boolean
	Public Shared TraySingleClickAction as ApplicationCommand
	Public Shared TrayDoubleClickAction as ApplicationCommand
	Public Shared DisableInPlaceEditing as Boolean
	Public Shared ReTagFilesOnDrop as Boolean
	Public Shared ShowFloatingLyricsWindow as Boolean
	Public Shared LyricsTransparentWindow as Boolean
	Public Shared RotateCoverArt as Boolean
	Public Shared AutoMinimiseDialogWindow as Boolean
	Public Shared CustomTitleBarEnabled as Boolean
	Public Shared CustomTitleBarFormat as NamingConvention
	Public Shared AutoFitColumns as Boolean
	Public Shared ShowOverlayAsTabs as Boolean
	Public Shared NarrowScrollBars as Boolean
	Public Const SmoothScroll as Boolean = True
	Public Shared EffectiveNarrowScrollBars as Boolean
	''' <summary>
	''' Subtracts NarrowScrollBarMargin from the system width. For example, a system width of 17
	''' with a margin of 5 gives 12, and with the default margin of 0 the system width comes back
	''' unchanged.
	''' </summary>
	Public Shared Readonly Property VerticalScrollBarWidth as Integer
		Get
			Return SystemInformation.VerticalScrollBarWidth - NarrowScrollBarMargin
		End Get
	End Property

	''' <summary>
	''' Applies the same subtraction as VerticalScrollBarWidth to the system's horizontal bar
	''' height.
	''' </summary>
	Public Shared Readonly Property HorizontalScrollBarHeight as Integer
		Get
			Return SystemInformation.HorizontalScrollBarHeight - NarrowScrollBarMargin
		End Get
	End Property

	''' <summary>
	''' Shared by both scroll bar properties, and neither applies a lower limit to the result.
	''' </summary>
	Public Shared NarrowScrollBarMargin as Integer
	Public Shared SynchronisePlayingSelected as Boolean
	Public Shared ShowRemainingPlayTime as Boolean
	Public Shared DrawCircularArtistPicture as Boolean
	Public Shared DisableRowAutoSelect as Boolean
	Public Shared DisableGradientColors as Boolean

	Public Class ConfirmationOptions
		Public Shared PromptPermanentDelete as Boolean
		Public Shared PromptDeleteFromPlaylist as Boolean
		Public Shared DisablePermanentDeleteFromPlaylist as Boolean
		Public Shared PromptPasteTags as Boolean
		Public Shared DeleteUnreferencedArtwork as Boolean
		Public Shared PromptDeleteArtwork as Boolean
		Public Shared CheckDuplicatesInPlaylist as Boolean
		Public Shared PromptForPictureSaveOptions as Boolean
		Public Shared DefaultFileDeleteAction as DeleteOption
		Public Shared PromptWarnMissingTags as Boolean
		Public Shared PromptRemoveDeadLinks as Boolean

		Public Shared Sub Load(appSettings as ApplicationSettings)
			PromptPermanentDelete = appSettings.GetBoolean("ConfirmationPermanentDelete")
			PromptDeleteFromPlaylist = appSettings.GetBoolean("ConfirmationPromptDeleteFromPlaylist")
			DisablePermanentDeleteFromPlaylist = appSettings.GetBoolean("ConfirmationDisablePermDeleteFromPlaylist")
			' Stored inverted under a "NoPasteTags" key, and Save negates it back, so the two
			' negations must change together.
			PromptPasteTags = Not appSettings.GetBoolean("ConfirmationPromptNoPasteTags")
			DeleteUnreferencedArtwork = appSettings.GetBoolean("ConfirmationDeleteUnreferencedArtwork")
			PromptDeleteArtwork = appSettings.GetBoolean("ConfirmationPromptDeleteArtwork")
			CheckDuplicatesInPlaylist = appSettings.GetBoolean("ConfirmationCheckDuplicatesInPlaylist")
			PromptForPictureSaveOptions = appSettings.GetBoolean("ConfirmationPromptForPictureSaveOptions")
			' Stored as a plain integer and cast without a range check, so any stored number
			' becomes a DeleteOption value.
			DefaultFileDeleteAction = CType(appSettings.GetInteger("ConfirmationDefaultFileDeleteOption"), DeleteOption)
			' This key must match the one Save writes character for character, or the setting is
			' lost on the next load.
			PromptWarnMissingTags = appSettings.GetBoolean("ConfirmationPromptWarnMisssingTags")
			PromptRemoveDeadLinks = appSettings.GetBoolean("ConfirmationPromptRemoveDeadLinks2")
		End Sub

		Public Shared Sub Save(writer as XmlStreamWriter)
			writer.WriteValue("ConfirmationPermanentDelete", PromptPermanentDelete)
			writer.WriteValue("ConfirmationPromptDeleteFromPlaylist", PromptDeleteFromPlaylist)
			writer.WriteValue("ConfirmationDisablePermDeleteFromPlaylist", DisablePermanentDeleteFromPlaylist)
			writer.WriteValue("ConfirmationPromptNoPasteTags", Not PromptPasteTags)
			writer.WriteValue("ConfirmationDeleteUnreferencedArtwork", DeleteUnreferencedArtwork)
			writer.WriteValue("ConfirmationPromptDeleteArtwork", PromptDeleteArtwork)
			writer.WriteValue("ConfirmationCheckDuplicatesInPlaylist", CheckDuplicatesInPlaylist)
			writer.WriteValue("ConfirmationPromptForPictureSaveOptions", PromptForPictureSaveOptions)
			writer.WriteValue("ConfirmationDefaultFileDeleteOption", CInt(DefaultFileDeleteAction))
			writer.WriteValue("ConfirmationPromptWarnMisssingTags", PromptWarnMissingTags)
			writer.WriteValue("ConfirmationPromptRemoveDeadLinks2", PromptRemoveDeadLinks)
		End Sub
	End Class

	Public Class Search
		Public Shared IgnoreDiacriticMarks as Boolean
		Public Shared SpecificFields as Boolean
		Public Shared Fields() as TagCode
		Public Shared PlusFilename as Boolean
		''' <summary>
		''' Has five slots, 0 to 4, and only indices 1 and 2 are loaded and saved here.
		''' </summary>
		Public Shared ShowEntireAlbum(4) as Boolean

		Public Shared Sub Load(appSettings as ApplicationSettings)
			IgnoreDiacriticMarks = appSettings.GetBoolean("TagIgnoreDiacriticMarks")
			SpecificFields = appSettings.GetBoolean("NavigatorSearchSpecific")
			Dim values as List(Of Byte) = appSettings.GetByteList("NavigatorQuickSearchFields.unsignedByte")
			Dim fieldList as List(Of TagCode)
			' An empty list still yields a non-null empty array. Save depends on this, because
			' building a List from Nothing throws.
			If values.Count = 0 Then
				Fields = New TagCode() {}
			Else
				' When quick-search fields exist but no NavigatorSearchSpecific value was stored,
				' specific-field searching is switched on.
				If Not appSettings.ValueExists("NavigatorSearchSpecific") Then
					SpecificFields = True
				End If
				fieldList = New List(Of TagCode)()
				For Each value as Byte In values
					Dim field as TagCode = CType(value, TagCode)
					fieldList.Add(field)
					' The flag is set only when Lyrics is among the fields and specific-field
					' search is on after the check above. This code sets it to True but never back
					' to False.
					If field = TagCode.Lyrics AndAlso SpecificFields Then
						FileManager.LoadLyricsOnStartup = True
					End If
				Next
				Fields = fieldList.ToArray()
			End If
			PlusFilename = appSettings.GetBoolean("NavigatorSearchUrl")
			ShowEntireAlbum(1) = appSettings.GetBoolean("NavigatorSearchShowAlbum")
			ShowEntireAlbum(2) = appSettings.GetBoolean("NavigatorSearchShowArtworkAlbum")
		End Sub

		Public Shared Sub Save(writer as XmlStreamWriter)
			writer.WriteValue("TagIgnoreDiacriticMarks", IgnoreDiacriticMarks)
			writer.WriteValue("NavigatorSearchSpecific", SpecificFields)
			writer.WriteValue("NavigatorQuickSearchFields", New List(Of TagCode)(Fields), False)
			writer.WriteValue("NavigatorSearchUrl", PlusFilename)
			writer.WriteValue("NavigatorSearchShowAlbum", ShowEntireAlbum(1))
			writer.WriteValue("NavigatorSearchShowArtworkAlbum", ShowEntireAlbum(2))
		End Sub
	End Class

	Public Class Sort
		Public Shared IgnoreNamePrefixes as Boolean
		Public Shared DisableSortAsTags as Boolean
		Private Shared ignoreNamePrefixListValues as List(Of String)
		''' <summary>
		''' Setting the list rebuilds the comparer's prefix data. The list must not be Nothing, and
		''' the setter reads IgnoreNamePrefixes, so that flag has to be set first, as Load does.
		''' </summary>
		Public Shared Property IgnoreNamePrefixList As List(Of String)
			Get
				Return ignoreNamePrefixListValues
			End Get

			Set(value As List(Of String))
				ignoreNamePrefixListValues = value
				MediaFileComparer.SortFunctionIgnorePrefixes = New String(ignoreNamePrefixListValues.Count - 1) {}
				Dim singleCharPrefixes As String = Nothing
				Dim prefixes As List(Of String) = New List(Of String)
				' Walks backwards but writes by index i, so SortFunctionIgnorePrefixes keeps the
				' original order. Prefixes and singleCharPrefixes come out reversed.
				For i As Integer = ignoreNamePrefixListValues.Count - 1 To 0 Step -1
					Dim prefix as String = ignoreNamePrefixListValues(i)
					' Each entry must be non-empty, because prefix(0) on "" throws. Letter
					' prefixes keep their trailing space. Others are trimmed, and single
					' characters are pooled. For example, {"The ", "( ", "'"} gives singleCharPrefixes "'("
					' and prefixes {"The "}.
					If Char.IsLetter(prefix(0)) Then
						prefixes.Add(prefix)
						MediaFileComparer.SortFunctionIgnorePrefixes(i) = prefix
					Else
						prefix = prefix.TrimEnd()
						MediaFileComparer.SortFunctionIgnorePrefixes(i) = prefix
						If prefix.Length = 1 Then
							singleCharPrefixes &= prefix
						Else
							prefixes.Add(prefix)
						End If
					End If
				Next

                ' An empty list leaves a zero-length array, which is replaced by a single "The "
                ' entry.
                If MediaFileComparer.SortFunctionIgnorePrefixes.Length = 0 Then
                    MediaFileComparer.SortFunctionIgnorePrefixes = {"The "}
                End If

                ' SortFunctionIgnorePrefixes is filled whatever the flag says. Only the comparer's
                ' active prefixes and characters depend on it, and with the flag off the prefix
                ' array is emptied and the characters set to Nothing.
                If IgnoreNamePrefixes = False Then
                    MediaFileComparer.IgnoreNamePrefixes = New String() {}
                    MediaFileComparer.IgnoreNameChars = Nothing
                Else
                    MediaFileComparer.IgnoreNamePrefixes = prefixes.ToArray()
                    MediaFileComparer.IgnoreNameChars = singleCharPrefixes
                End If

                ' Runs last, after every comparer field above holds its new value.
                MediaFileComparer.ResetComparableNames()
			End Set
		End Property

		Public Shared Sub Load(appSettings as ApplicationSettings)
			Dim keyName as String
			Dim sortMap as KeyValuePair(Of String, String)()
			' A closure over keyName and sortMap: set keyName, invoke it, then read sortMap. The
			' value is split on ChrW(1), falling back to ChrW(0) when that gives one part, and the
			' parts are paired as key then value. Four parts A, B, C, D give (A,B) and (C,D). Five
			' parts give two pairs and drop the last part. One part gives an upper bound of 1 \ 2
			' - 1 = -1, which is an empty array.
			Dim getStringList As MethodInvoker = Sub()
													Dim value as String = appSettings.GetString(keyName)
													If String.IsNullOrEmpty(value) Then
														sortMap = New KeyValuePair(Of String, String)() {}
													Else
														Dim parts As String() = value.Split(ChrW(1))
														If parts.Length = 1 Then parts = value.Split(ChrW(0))
														sortMap = New KeyValuePair(Of String, String)(parts.Length \ 2 - 1) {}
														For k As Integer = 0 To sortMap.Length - 1
															sortMap(k) = New KeyValuePair(Of String, String)(parts(k * 2), parts(k * 2 + 1))
														Next
													End If
												End Sub
			DisableSortAsTags = appSettings.GetBoolean("DisableSortAsTags")
			' Evaluated before the mapping is read, so it is True only when no ArtistSortMapping
			' value has been stored.
			EnvironmentSettings.InitialiseCustomSortMapping = Not appSettings.ValueExists("ArtistSortMapping")
			keyName = "ArtistSortMapping"
			getStringList()
			MediaFileComparer.SetArtistSortMapping(sortMap)
			keyName = "AlbumSortMapping"
			getStringList()
			MediaFileComparer.SetAlbumSortMapping(sortMap)
			' Must come before IgnoreNamePrefixList, whose setter reads this flag.
			IgnoreNamePrefixes = appSettings.GetBoolean("TagIgnoreArtistPrefixes")
			IgnoreNamePrefixList = appSettings.GetStringList("TagSortingIgnoreArtistPrefixList.string")
		End Sub

		Public Shared Sub Save(writer as XmlStreamWriter)
			Dim keyName as String
			Dim sortMap as KeyValuePair(Of String, String)()
			' Mirrors Load's parser by joining every key and value with ChrW(1) and removing the
			' trailing separator. With "|" standing for ChrW(1), {(A,B),(C,D)} becomes A|B|C|D. An
			' empty map writes an empty string, which Load reads back as an empty array.
			Dim setStringList As MethodInvoker = Sub()
													Dim text As New StringBuilder(4096)
													If sortMap.Length > 0 Then
														For k As Integer = 0 To sortMap.Length - 1
															text.Append(sortMap(k).Key)
															text.Append(ChrW(1))
															text.Append(sortMap(k).Value)
															text.Append(ChrW(1))
														Next
														text.Length -= 1
													End If
													writer.WriteValue(keyName, text.ToString())
												End Sub
			keyName = "ArtistSortMapping"
			sortMap = MediaFileComparer.GetArtistSortMapping(Nothing)
			setStringList()
			keyName = "AlbumSortMapping"
			sortMap = MediaFileComparer.GetAlbumSortMapping()
			setStringList()
			writer.WriteValue("TagIgnoreArtistPrefixes", IgnoreNamePrefixes)
			writer.WriteValue("TagSortingIgnoreArtistPrefixList", IgnoreNamePrefixList)
			writer.WriteValue("DisableSortAsTags", DisableSortAsTags)
		End Sub
		
		''' <summary>
		''' Persists through UserConfiguration.SaveSettings, and nothing in this method writes the
		''' mappings itself.
		''' </summary>
		Public Shared Sub SaveCustomSortMapping()
			UserConfiguration.SaveSettings()
		End Sub

	End Class

	Public Class HighlightingRules

		Public Shared Sub Load(appSettings as ApplicationSettings)
			Dim fileRules as List(Of HighlightingRule), allFileRules as List(Of HighlightingRule), allActiveFileRules as List(Of HighlightingRule)
			' Rebuilds all three lists on every call, so one call's results must be copied out
			' before the next call. An unnamed rule gets "Rule#" plus its 1-based position,
			' counting disabled rules as well, so an unnamed third rule becomes Rule#3. Enabled
			' rules go to the active list, and enabled rules with IncludeText also go to
			' allFileRules.
			Dim loadRules = Sub(keyName as String)
								fileRules = New List(Of HighlightingRule)()
								allFileRules = New List(Of HighlightingRule)()
								allActiveFileRules = New List(Of HighlightingRule)()
								For Each rule in appSettings.GetFilteredGroup(keyName)
									Dim hr = New HighlightingRule(appSettings.GetString(keyName & ".Name", rule), appSettings.GetQuery(keyName & ".Query", rule, False), appSettings.GetString(keyName & ".Icon", rule), Color.FromArgb(appSettings.GetInteger(keyName & ".Colour", rule)), appSettings.GetBoolean(keyName & ".IncludeText", rule), appSettings.GetBoolean(keyName & ".Disabled", rule))
									fileRules.Add(hr)
									If String.IsNullOrEmpty(hr.Name) Then hr.Name = "Rule#" & fileRules.Count
									If Not hr.Disabled Then
										If hr.IncludeText Then allFileRules.Add(hr)
										allActiveFileRules.Add(hr)
									End If
								Next
							End Sub
			loadRules("TagHighlightingRules.Rule")

			' Copied out here because the album call below replaces these lists.
			HighlightingRulesManager.FileRules = fileRules.ToArray()
			
			' True when at least one enabled tag rule has IncludeText set.
			HighlightingRulesManager.AnyTextFileRules = allFileRules.Count > 0
			HighlightingRulesManager.ActiveFileRules = allActiveFileRules.ToArray()
			
			loadRules("AlbumHighlightingRules.Rule")
			HighlightingRulesManager.AlbumRules = fileRules.ToArray()
			HighlightingRulesManager.ActiveAlbumRules = allActiveFileRules.ToArray()
		End Sub

		Public Shared Sub Save(writer as XmlStreamWriter)
			' Writes nothing, not even the group element, when the array is empty, and writes
			' IncludeText and Disabled only when they are True. The array must not be Nothing.
			' Colour is saved as the ARGB integer that Load turns back into a Color.
			Dim saveRules = Sub(keyName as String, rules as HighlightingRule())
								If rules.Length > 0 Then
									writer.WriteStartElement(keyName)
									For Each rule in rules
										writer.WriteStartElement("Rule")
										writer.WriteValue("Name", rule.Name)
										writer.WriteValue(Nothing, rule.Filter)
										writer.WriteValue("Icon", rule.IconFilename)
										writer.WriteValue("Colour", rule.Color.ToArgb())
										If rule.IncludeText Then
											writer.WriteValue("IncludeText", True)
										End If
										If rule.Disabled Then
											writer.WriteValue("Disabled", True)
										End If
										writer.WriteEndElement()
									Next
									writer.WriteEndElement()
								End If
							End Sub
		
			saveRules("TagHighlightingRules", HighlightingRulesManager.FileRules)
			saveRules("AlbumHighlightingRules", HighlightingRulesManager.AlbumRules)
		End Sub
	End Class

	Public Class Hotkeys
		Public Shared Buttons as List(Of CommandLabelPair)
		Public Shared MouseX1Button as ApplicationCommand
		Public Shared MouseX2Button as ApplicationCommand

		Public Shared Sub Load(appSettings as ApplicationSettings)
			' Buttons is replaced on each load rather than appended to.
			Buttons = New List(Of CommandLabelPair)()
			Dim commandLabels as List(Of List(Of XmlField)) = appSettings.GetFilteredGroup("HotKeys.CommandLabelPair")
			Dim keyCommands as List(Of List(Of XmlField)) = appSettings.GetFilteredGroup("HotKeys.KeyCommandPair")
			
			' With no stored key bindings, default handling is installed instead, and labelled
			' buttons are still read further down.
			If keyCommands.Count = 0 Then
				KeyboardHandler.InitialiseDefaultHandling()
			Else
				For Each keyCommand as List(Of XmlField) in keyCommands
					' A command stored by name is parsed as an enum. Otherwise the raw integer is
					' accepted only when negative, and any other value leaves the command as None,
					' so the entry is skipped.
					Dim storedCommand as [Enum] = appSettings.GetEnum("HotKeys.KeyCommandPair.Command", GetType(ApplicationCommand), keyCommand)
					Dim command as ApplicationCommand = ApplicationCommand.None
					If storedCommand Is Nothing Then
						Dim rawCommand as Integer = appSettings.GetInteger("HotKeys.KeyCommandPair.Command", keyCommand)
						If rawCommand < 0 Then command = CType(rawCommand, ApplicationCommand)
					Else
						command = DirectCast(storedCommand, ApplicationCommand)
					End If
					If command <> ApplicationCommand.None Then
						KeyboardHandler.AddKeyCommandPair(CType(appSettings.GetInteger("HotKeys.KeyCommandPair.Key", keyCommand), Keys), appSettings.GetBoolean("HotKeys.KeyCommandPair.IsGlobal", keyCommand), command)
						' Button text can also come from a key binding entry, but Save only ever
						' writes it inside a CommandLabelPair.
						Dim buttonText as String = appSettings.GetString("HotKeys.KeyCommandPair.Button", keyCommand)
						If Not String.IsNullOrEmpty(buttonText) Then
							Buttons.Add(New CommandLabelPair(command, buttonText))
						End If
					End If
				Next
			End If
			' Label pairs are appended after any buttons taken from key bindings, with no check
			' for duplicates.
			For Each commandLabel as List(Of XmlField) in commandLabels
				Dim storedCommand as [Enum] = appSettings.GetEnum("HotKeys.CommandLabelPair.Command", GetType(ApplicationCommand), commandLabel)
				Dim command as ApplicationCommand = ApplicationCommand.None
				Dim buttonText as String
				If storedCommand Is Nothing Then
					Dim rawCommand as Integer = appSettings.GetInteger("HotKeys.CommandLabelPair.Command", commandLabel)
					If rawCommand < 0 Then command = CType(rawCommand, ApplicationCommand)
				Else
					command = DirectCast(storedCommand, ApplicationCommand)
				End If
				buttonText = appSettings.GetString("HotKeys.CommandLabelPair.Button", commandLabel)
				If command <> ApplicationCommand.None AndAlso Not String.IsNullOrEmpty(buttonText) Then
					Buttons.Add(New CommandLabelPair(command, buttonText))
				End If
			Next
			' The mouse side-button commands are read from top-level keys, outside the HotKeys
			' group.
			MouseX1Button = DirectCast(appSettings.GetEnum("HotkeysMouseX1", GetType(ApplicationCommand)), ApplicationCommand)
			MouseX2Button = DirectCast(appSettings.GetEnum("HotkeysMouseX2", GetType(ApplicationCommand)), ApplicationCommand)
		End Sub

		Public Shared Sub Save(writer as XmlStreamWriter)
			writer.WriteStartElement("HotKeys")
			' Bindings come from KeyboardHandler's active list, not from anything stored in this
			' class.
			For Each keyCommand as KeyCommandPair in KeyboardHandler.GetActiveKeyAndCommands()
				writer.WriteStartElement("KeyCommandPair")
				writer.WriteValue("Key", CInt(keyCommand.Key))
				' Commands are written by enum name, which is the form Load's GetEnum tries first.
				writer.WriteValue("Command", keyCommand.Command.ToString)
				writer.WriteValue("IsGlobal", keyCommand.IsGlobal)
				writer.WriteEndElement()
			Next
			For Each button as CommandLabelPair in Buttons
				' Entries with empty text are skipped, matching Load, which drops them too.
				If Not String.IsNullOrEmpty(button.Text) Then
					writer.WriteStartElement("CommandLabelPair")
					writer.WriteValue("Command", button.Command.ToString)
					writer.WriteValue("Button", button.Text)
					writer.WriteEndElement()
				End If
			Next
			' Closes the HotKeys element before the mouse values, so they are written at top
			' level, where Load reads them.
			writer.WriteEndElement()
			writer.WriteValue("HotkeysMouseX1", MouseX1Button.ToString)
			writer.WriteValue("HotkeysMouseX2", MouseX2Button.ToString)
		End Sub
	End Class

	Public Shared Sub Load(appSettings as ApplicationSettings)
		' During a V25 upgrade the font, skin and border values are not read, so those fields keep
		' whatever they held before Load.
		If Not UserConfiguration.IsV25Upgrade Then
			DefaultFont = appSettings.GetFont("GUI_Font")
			SkinFilename = appSettings.GetString("GUI_Skin")
			UseNativeWindowBorders = appSettings.GetBoolean("GUI_Borders")
		End If
		' The effective value starts equal to the stored one on every load, and only
		' UseNativeWindowBorders itself is saved.
		EffectiveUseNativeWindowBorders = UseNativeWindowBorders
		ShowSplashScreen = appSettings.GetBoolean("SystemShowSplashScreen")
		StartMinimised = appSettings.GetBoolean("SystemStartMinimised")
		MinimiseTo = CType(appSettings.GetInteger("SystemMinimiseTo"), ApplicationWindowType)
		AlwaysShowTrayIcon = appSettings.GetBoolean("SystemAlwaysShowTrayIcon")
		TrayDoubleClickAction = DirectCast(appSettings.GetEnum("SystemTrayDoubleClickAction", GetType(ApplicationCommand)), ApplicationCommand)
		TraySingleClickAction = DirectCast(appSettings.GetEnum("SystemTraySingleClickAction", GetType(ApplicationCommand)), ApplicationCommand)
		DisableInPlaceEditing = appSettings.GetBoolean("NavigatorDisableInPlaceEditing")
		ReTagFilesOnDrop = appSettings.GetBoolean("GUI_RetagOnDrop")
		' True only when the stored dock value is exactly 5.
		ShowFloatingLyricsWindow = appSettings.GetInteger("FormNowPlayingLyricsDock") = 5
		LyricsTransparentWindow = appSettings.GetBoolean("LyricsTransparentWindow")
		' Stored inverted as a lock flag, and Save negates it back.
		RotateCoverArt = Not appSettings.GetBoolean("SystemLockCoverArt")
		AutoMinimiseDialogWindow = appSettings.GetBoolean("FormAutoMinimise")
		CustomTitleBarEnabled = appSettings.GetBoolean("FormNowPlayingTitleBarEnabled")
		CustomTitleBarFormat = New NamingConvention(appSettings.GetNamingRules("FormNowPlayingTitleBar.NamingRule"))
		ShowOverlayAsTabs = appSettings.GetBoolean("GUI_ShowOvrAsTab")
		AutoFitColumns = appSettings.GetBoolean("SystemAutoFitColumns")
		NarrowScrollBars = appSettings.GetBoolean("GUI_NarrowScrB")
		DrawCircularArtistPicture = appSettings.GetBoolean("GUI_ArtistPicCircle")
		SynchronisePlayingSelected = appSettings.GetBoolean("GUI_SyncPlaySelect")
		ShowRemainingPlayTime = appSettings.GetBoolean("FormPlayerShowRemaining")
		DisableRowAutoSelect = appSettings.GetBoolean("GUI_DisableRowAutoSelect")
		DisableGradientColors = appSettings.GetBoolean("GUI_DisableGradientColors")
		' Cleared first so that bindings from an earlier load do not remain when Hotkeys.Load adds
		' the stored ones or installs the defaults.
		KeyboardHandler.Clear()
		Hotkeys.Load(appSettings)
		ConfirmationOptions.Load(appSettings)
		Search.Load(appSettings)
		Sort.Load(appSettings)
		HighlightingRules.Load(appSettings)
	End Sub

	''' <summary>
	''' Writes the top-level values first, then each nested group in the same order Load reads them.
	''' </summary>
	Public Shared Sub Save(writer as XmlStreamWriter)
		writer.WriteValue("GUI_Font", DefaultFont)
		writer.WriteValue("GUI_Skin", SkinFilename)
		writer.WriteValue("GUI_Borders", UseNativeWindowBorders)
		writer.WriteValue("SystemLanguage", Language)
		writer.WriteValue("SystemShowSplashScreen", ShowSplashScreen)
		writer.WriteValue("SystemStartMinimised", StartMinimised)
		writer.WriteValue("SystemMinimiseTo", CInt(MinimiseTo))
		writer.WriteValue("SystemAlwaysShowTrayIcon", AlwaysShowTrayIcon)
		writer.WriteValue("SystemTrayDoubleClickAction", TrayDoubleClickAction.ToString())
		writer.WriteValue("SystemTraySingleClickAction", TraySingleClickAction.ToString())
		writer.WriteValue("NavigatorDisableInPlaceEditing", DisableInPlaceEditing)
		writer.WriteValue("GUI_RetagOnDrop", ReTagFilesOnDrop)
		writer.WriteValue("FormNowPlayingLyricsDock", ShowFloatingLyricsWindow)
		writer.WriteValue("LyricsTransparentWindow", LyricsTransparentWindow)
		writer.WriteValue("SystemLockCoverArt", Not RotateCoverArt)
		writer.WriteValue("FormAutoMinimise", AutoMinimiseDialogWindow)
		writer.WriteValue("FormNowPlayingTitleBarEnabled", CustomTitleBarEnabled)
		' Saves the rule list that Load passes to the NamingConvention constructor.
		writer.WriteValue("FormNowPlayingTitleBar", CustomTitleBarFormat.Rules)
		writer.WriteValue("GUI_ShowOvrAsTab", ShowOverlayAsTabs)
		writer.WriteValue("SystemAutoFitColumns", AutoFitColumns)
		writer.WriteValue("GUI_NarrowScrB", NarrowScrollBars)
		writer.WriteValue("GUI_ArtistPicCircle", DrawCircularArtistPicture)
		writer.WriteValue("GUI_SyncPlaySelect", SynchronisePlayingSelected)
		writer.WriteValue("FormPlayerShowRemaining", ShowRemainingPlayTime)
		writer.WriteValue("GUI_DisableRowAutoSelect", DisableRowAutoSelect)
		writer.WriteValue("GUI_DisableGradientColors", DisableGradientColors)
		Hotkeys.Save(writer)
		ConfirmationOptions.Save(writer)
		Search.Save(writer)
		Sort.Save(writer)
		HighlightingRules.Save(writer)
	End Sub
End Class
End Namespace
