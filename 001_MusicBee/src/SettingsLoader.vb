' Locates, loads, recovers and saves the application's settings file, and rewrites stored folder
' paths when a library moves. InitializeSettings chooses the settings folder for a portable or
' per-user install. It then tries the current file, then an older two-file format, then the .bak
' backup, and finally falls back to defaults chosen by language. Every successful route ends in
' LoadSettingsFile, which passes one SettingsReader to each settings section in a fixed order.
' SaveSettings writes those sections into one XML document under a lock, and the public Boolean
' flags record how startup went.
Imports System.Globalization
Imports FileServices.FileServices

Friend NotInheritable Class SettingsLoader
	''' <summary>
	''' Set to False only when an existing settings file threw while loading, whether or not the
	''' backup later loaded.
	''' </summary>
	Public Shared SettingsValid As Boolean = True

	''' <summary>
	''' Set in the Finally of InitializeSettings, so it is True after any attempt, including a
	''' failed or cancelled one.
	''' </summary>
	Public Shared StartupAttempted As Boolean = False

	''' <summary>
	''' Set when the older StartupSettings.ini/MusicBeeSettings.ini pair was imported because no
	''' current settings file existed.
	''' </summary>
	Public Shared RecoveredFromBackup As Boolean = False

	''' <summary>
	''' True when no usable settings file was found, or when both the main file and the backup
	''' failed to load.
	''' </summary>
	Public Shared NeedsSetup As Boolean = False

	Public Shared ReservedFlag As Boolean = False

	''' <summary>
	''' Makes SaveSettings copy the existing file to .bak only before the first default-path save of
	''' the process, so the backup keeps the state from startup rather than the last save.
	''' </summary>
	Private Shared _backupCreated As Boolean = False

	''' <summary>
	''' Serialises SaveSettings so two saves never write the same file at once.
	''' </summary>
	Private Shared ReadOnly SaveLock As Object = New Object()

	''' <summary>
	''' Returns True once some settings have been loaded, from a file or from defaults, and False if
	''' the user cancels language selection or an unhandled error occurs, since the outer Catch
	''' swallows every exception.
	''' </summary>
	Public Shared Function InitializeSettings() As Boolean
		Dim settingsFilePath As FilePath2
		Dim settingsExists As Boolean

		Try
			AppEnvironment.IsPortable = FileSearch.IsPortableInstall(AppEnvironment.ApplicationPath)

			Dim backupFilePath As FilePath2

			If AppEnvironment.IsPortable Then
				settingsFilePath = TempFiles.ResolveFile(AppEnvironment.ApplicationPath, "MusicBee3Settings.ini")

				AppEnvironment.SettingsFolder = AppEnvironment.ApplicationPath
				AppEnvironment.StorageFolder = AppEnvironment.SettingsFolder

				Dim legacySettingsPath As FilePath2 = TempFiles.ResolveFile(AppEnvironment.ApplicationPath, "MusicBee3Settings.bak")

				' A leftover .bak with no .ini is promoted to the main file rather than treated as
				' a fresh install.
				If FileService.FileExists(settingsFilePath) Then
					settingsExists = True
				ElseIf FileService.FileExists(legacySettingsPath) Then
					FileService.MoveFile(legacySettingsPath, settingsFilePath, False, False)
					settingsExists = True
				Else
					settingsExists = False
				End If
			Else
				AppEnvironment.SettingsFolder = FolderPath.Combine(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.ApplicationData), "MusicBee")
				AppEnvironment.StorageFolder = FolderPath.Combine(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.LocalApplicationData), "MusicBee")

				settingsFilePath = TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "MusicBee3Settings.ini")

				Dim legacySettingsPath As FilePath2 = TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "MusicBee3Settings.bak")

				If FileService.FileExists(settingsFilePath) Then
					settingsExists = True
				ElseIf FileService.FileExists(legacySettingsPath) Then
					FileService.MoveFile(legacySettingsPath, settingsFilePath, False, False)
					settingsExists = True
				Else
					settingsExists = False
				End If
			End If

			' The backup sits next to whichever settings file was chosen, with only the file name
			' replaced.
			backupFilePath = settingsFilePath
			backupFilePath.SetFileName("MusicBee3Settings.bak")

			NeedsSetup = Not settingsExists

			' Default origin of the settings; LoadLegacySettings may replace it with the
			' SettingsPath entry from the old file.
			AppSettings2.OriginalSetPath = AppEnvironment.SettingsFolder

			' On success, settingsFilePath is changed by reference to the legacy
			' MusicBeeSettings.ini, and that file is then loaded below.
			If NeedsSetup AndAlso LoadLegacySettings(settingsFilePath) Then
				RecoveredFromBackup = True
				settingsExists = True
				NeedsSetup = False
			End If

			If settingsExists Then
				Try
					LoadSettingsFile(settingsFilePath, Nothing)

					Return True
				Catch ex As TypeInitializationException
					' A type initializer failing points to a native component that cannot load, so
					' the app cannot run and exits instead of trying recovery.
					MessageBox.Show(String.Format(Localiser.GetText("Main.msg.UnlBdll", "Unable to load {0}: This could be due to directly running a patch version instead of installing it, or it could be your security software blocking this component (try whitelisting MusicBee in the security software)."), "MusicBeeBass.dll"))

					Environment.Exit(-1)
				Catch ex As Exception
					SettingsValid = False

					ErrorLog.WriteExceptionToLog(ex)

					Try
						' The bad file is moved aside under a UTC timestamp name, for example
						' MusicBee3Settings_corrupted_20240101120000.ini, so the backup can take
						' its place; a failed rename is ignored.
						FileService.RenameFile(settingsFilePath, TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "MusicBee3Settings_corrupted_" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".ini"), False)
					Catch
					End Try

					If FileService.FileExists(backupFilePath) Then
						FileService.MoveFile(backupFilePath, settingsFilePath, True, False)

						Try
							LoadSettingsFile(settingsFilePath, Nothing)

							Return True
						Catch
						End Try
					End If

					' Reached when there is no backup or the backup also failed, so the code falls
					' through to the default-language path below.
					NeedsSetup = True
				End Try
			End If

			' With an English UI culture, defaults are loaded without asking; any other culture
			' shows the language dialog.
			If CultureInfo.CurrentCulture.TwoLetterISOLanguageName = "en" Then
				LoadSettingsFile(FilePath2.Empty, "English")

				Return True
			End If

			Using languageSelector As New LanguageSelectionForm
				If languageSelector.ShowDialog() = DialogResult.OK Then
					LoadSettingsFile(FilePath2.Empty, languageSelector.SelectedLanguage)

					Return True
				End If
			End Using
		Catch
		Finally
			StartupAttempted = True
		End Try

		Return False
	End Function

	''' <summary>
	''' With an empty path and a language name, this loads defaults in that language instead of
	''' reading SystemLanguage from a file. The language is applied to Localiser before any section
	''' loads.
	''' </summary>
	Private Shared Sub LoadSettingsFile(ByVal settingsFilePath As FilePath2, ByVal defaultLanguage As String)
		Dim startupSettings As New SettingsReader(settingsFilePath, False, Nothing)

		If defaultLanguage IsNot Nothing Then
			Settings.Language = defaultLanguage
		Else
			Settings.Language = startupSettings.GetString("SystemLanguage")
		End If

		Localiser.LoadLanguage(Settings.Language)

		AppSettings2.LoadSettings(startupSettings)
		LoadFieldSettings(startupSettings)
		Settings.LoadSettings(startupSettings, SaveFlags.None)
		SettingsHub.LoadAll(startupSettings, SaveFlags.None)
		OrganisationSettings.LoadSettings(startupSettings)
		AppSettings.ReadSettings(startupSettings)
		PluginSettings.LoadSettings(startupSettings)
		TagSettings.LoadSettings(startupSettings)
		AlbumGroupingSettings.LoadAlbumGroupingSettings(startupSettings)
		CodecLookup.LoadSettings(startupSettings)
		RipSettings.Load(startupSettings)
		BurnSettings.LoadSettings(startupSettings)
		DeviceConfiguration.Load(startupSettings)
		SettingsStore.LoadAll(startupSettings)
	End Sub

	''' <summary>
	''' Parses layout field overrides and wires the 20 custom tags and 50 virtual tags into the tag
	''' cache and registry. The overrides string holds entries split by "@@", each with fields split
	''' by "||".
	''' </summary>
	Private Shared Sub LoadFieldSettings(ByVal settingsFile As SettingsReader)
		Dim fieldMapper As ColumnDefinition
		Dim parts() As String
		Dim overrideDataType As String

		Dim unmatchedFieldMapperSettings As New List(Of ColumnDefinition)

		Dim unmatchedFieldMappersString As String = settingsFile.GetString("LayoutFieldOverrides")

		If Not String.IsNullOrEmpty(unmatchedFieldMappersString) Then
			Dim unmatchedFieldMappers() As String = unmatchedFieldMappersString.Split(New String() {"@@"}, StringSplitOptions.None)

			For i As Integer = 0 To unmatchedFieldMappers.Length - 1
				parts = unmatchedFieldMappers(i).Split(New String() {"||"}, StringSplitOptions.None)

				' Entry form is id||label||alignment with an optional ||datatype. For example,
				' "12||My Label||Right||Number" gives Code 12, Label "My Label", Alignment Right
				' and ValueKind Number. Entries with another field count, or an id outside 0 to
				' 255, are dropped.
				If parts.Length = 3 OrElse parts.Length = 4 Then
					Dim fieldID As Byte

					If Byte.TryParse(parts(0), fieldID) Then
						fieldMapper = New ColumnDefinition With {.Code = CType(fieldID, MusicBee.Media.TagCode), .Label = parts(1)}

						Dim alignment As String = parts(2)

						Select Case alignment
							Case "Center"
								fieldMapper.Alignment = HorizontalAlignment.Center
							Case "Right"
								fieldMapper.Alignment = HorizontalAlignment.Right
							Case Else
								' Any alignment text other than Center or Right, including empty,
								' means Left.
								fieldMapper.Alignment = HorizontalAlignment.Left
						End Select

						If parts.Length = 4 Then
							overrideDataType = parts(3)

							Select Case overrideDataType
								Case "Date"
									fieldMapper.ValueKind = MusicBee.DataType.[Date]
								Case "Number"
									fieldMapper.ValueKind = MusicBee.DataType.Number
								Case "Rating"
									fieldMapper.ValueKind = MusicBee.DataType.Rating
								Case "Enum"
									fieldMapper.ValueKind = MusicBee.DataType.[Enum]
								Case "Url"
									fieldMapper.ValueKind = MusicBee.DataType.Url
								Case Else
									' An unknown datatype name falls back to String; with only
									' three parts, ValueKind keeps its default.
									fieldMapper.ValueKind = MusicBee.DataType.[String]
							End Select
						End If

						unmatchedFieldMapperSettings.Add(fieldMapper)
					End If
				End If
			Next
		End If

		TagSettings.TagWriteSettings.FieldOverrides = unmatchedFieldMapperSettings.ToArray()
		TagCache.ApplyCustomTags()

		' Keys are 1-based, so i = 0 reads TagCustom1Id and TagVirtual1Id. Custom tags stop at
		' index 19, while virtual tags run to 49.
		For i As Integer = 0 To 49
			If i < 20 Then
				TagReader.MediaCatalog.CustomTags.TagIds(i) = settingsFile.GetString("TagCustom" & CStr(i + 1) & "Id")
				TagSettings.TagWriteSettings.CustomNames(i) = settingsFile.GetString("TagCustom" & CStr(i + 1) & "Name")
				TagSettings.TagWriteSettings.CustomOrders(i) = settingsFile.GetInt32("TagCustom" & CStr(i + 1) & "Order")
			End If

			TagSettings.TagWriteSettings.SetVirtualTagId(i, settingsFile.GetString("TagVirtual" & CStr(i + 1) & "Id"))
			TagReader.MediaCatalog.TagRegistry.SetVirtualTagKey(i, TagSettings.TagWriteSettings.GetVirtualTagId(i))
		Next

		' Renaming runs as a separate pass after every id and name from the file has been stored
		' by the loop above.
		For i As Integer = 0 To 49
			If i < 20 Then
				TagCache.RenameTag(i, TagSettings.TagWriteSettings.CustomNames(i))
			End If

			TagCache.RenameField(i, TagSettings.TagWriteSettings.GetVirtualTagId(i))
		Next

		For i As Integer = 0 To 49
			TagReader.MediaCatalog.TagRegistry.SetNamingTemplate(i, New NamingTemplate(settingsFile.GetEncodedString("TagVirtual" & CStr(i + 1) & "Template.NamingRule")))
		Next

		AppState.AggregateFunctions.Refresh()
	End Sub

	''' <returns>True if settings are loaded successfully</returns>
	Private Shared Function LoadLegacySettings(ByRef pStartupSettingsPath As FilePath2) As Boolean
		Dim startupSettingsIniPath, settingsIniPath As FilePath2

		If AppEnvironment.IsPortable Then
			startupSettingsIniPath = TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "StartupSettings.ini")
			settingsIniPath = TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "MusicBeeSettings.ini")
		Else
			Dim oldSettingsPath As FolderPath = FolderPath.Combine(FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.ApplicationData), "MusicBee")

			startupSettingsIniPath = TempFiles.ResolveFile(oldSettingsPath, "StartupSettings.ini")
			settingsIniPath = TempFiles.ResolveFile(oldSettingsPath, "MusicBeeSettings.ini")
		End If

		If FileService.FileExists(startupSettingsIniPath) AndAlso FileService.FileExists(settingsIniPath) Then
			Try
				' Accepts either decimal mark. For example, when the culture uses ",", the
				' delimiter is "." and "10.5" becomes "10,5" before parsing.
				Dim numberDelimiter As Char = If(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = ",", "."c, ","c)

				Dim fontFamilyName As String = Nothing
				Dim fontSize As Single = 0.0F
				Dim fontStyleValue As [Enum] = FontStyle.Regular

				' Entries apply in file order, so a path mapping from SettingsPath only affects
				' the LibraryPath and KnownLibraryPaths entries that come after it.
				For Each registryProperty As StringPair In XmlScanner.ReadEntriesFromFile(startupSettingsIniPath)
					Select Case registryProperty.First
						Case "SettingsPath"
							AppSettings2.OriginalSetPath = New FolderPath(registryProperty.Second)

							' In a portable install, paths recorded under the old settings folder
							' are mapped onto the current folder, so later Resolve calls translate
							' them.
							If AppEnvironment.IsPortable AndAlso AppSettings2.OriginalSetPath <> AppEnvironment.SettingsFolder Then
								AppEnvironment.PathMapper.AddMapping(AppSettings2.OriginalSetPath, AppEnvironment.SettingsFolder)
							End If
						Case "LibraryPath"
							AppSettings2.LibraryPath = AppEnvironment.PathMapper.Resolve(registryProperty.Second)
						Case "KnownLibraryPaths.string"
							AppSettings2.KnownLibraries.Add(AppEnvironment.PathMapper.Resolve(registryProperty.Second))
						Case "PromptLibrarySelection"
							Boolean.TryParse(registryProperty.Second, AppSettings2.PromptForLibrary)
						Case "DefaultFontFamily"
							fontFamilyName = registryProperty.Second
						Case "DefaultFontSize"
							If registryProperty.Second.IndexOf(numberDelimiter) <> -1 Then
								registryProperty.Second = registryProperty.Second.Replace(numberDelimiter, CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
							End If

							Single.TryParse(registryProperty.Second, fontSize)
						Case "DefaultFontStyle"
							EnumHelper.TryParseEnum(GetType(FontStyle), registryProperty.Second, fontStyleValue)
						Case "ProgressBarLocation"
							Dim lastSavedProgressBarLocationId As Integer

							If Integer.TryParse(registryProperty.Second, lastSavedProgressBarLocationId) Then SettingsHub.PlayerControlSettings.ProgressBarType = CType(lastSavedProgressBarLocationId, VisualiserStyle)
						Case "UseNativeWindow"
							Settings.SkinSettings.Borders = (String.Compare(registryProperty.Second, "True", StringComparison.OrdinalIgnoreCase) = 0)
					End Select
				Next

				' Imported settings always switch to this skin, whatever the old file held.
				Settings.SkinSettings.CurrentSkin = "MusicBee3.xmlc"

				' A font is built only when both a family name and a positive size were read; if
				' construction throws, GuiFont is cleared instead.
				If Not String.IsNullOrEmpty(fontFamilyName) AndAlso fontSize > 0.0F Then
					Try
						Settings.GuiFont = New Font(fontFamilyName, fontSize, CType(fontStyleValue, FontStyle), GraphicsUnit.Point)
					Catch
						Settings.GuiFont = Nothing
					End Try
				End If

				pStartupSettingsPath = settingsIniPath

				Return True
			Catch ex As Exception
				ErrorLog.LogWithTimestamp("Unable to load settings file: " & startupSettingsIniPath & Environment.NewLine & ex.Message)
			End Try
		End If

		Return False
	End Function

	Public Shared Function GetSettingsFilePath() As FilePath2
		Return TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "MusicBee3Settings.ini")
	End Function

	''' <summary>
	''' An empty path saves to the default settings file and may create the one-time backup; an
	''' explicit path is written as given with no backup.
	''' </summary>
	Public Shared Sub SaveSettings(ByVal pSettingsIniPath As FilePath2)
		SyncLock SaveLock
			Dim settingsIniPath As FilePath2

			If pSettingsIniPath.IsEmpty() Then
				settingsIniPath = GetSettingsFilePath()

				Dim settingsBakPath As FilePath2 = TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "MusicBee3Settings.bak")

				If Not _backupCreated Then
					If FileService.FileExists(settingsIniPath) Then FileService.CopyFile(settingsIniPath, settingsBakPath, True)

					_backupCreated = True
				End If
			Else
				settingsIniPath = pSettingsIniPath
			End If

			Try
				' The write sits in the Finally block, so it runs even though the Try returns at
				' once.
				Return
			Finally
				Try
					Using settingsFile As New XmlSettingsWriter(settingsIniPath)
						settingsFile.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
						settingsFile.WriteLine("<ApplicationSettings xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")

						AppSettings2.SaveSettings(settingsFile)
						Settings.SaveSettings(settingsFile, SaveFlags.None)
						SettingsHub.SaveAll(settingsFile, SaveFlags.None)
						OrganisationSettings.SaveSettings(settingsFile)
						AppSettings.WriteSettings(settingsFile)
						PluginSettings.SaveSettings(settingsFile)
						TagSettings.SaveSettings(settingsFile)
						AlbumGroupingSettings.SaveAlbumGroupingSettings(settingsFile)
						CodecLookup.SaveSettings(settingsFile)
						RipSettings.Save(settingsFile)
						BurnSettings.SaveSettings(settingsFile)
						DeviceConfiguration.Save(settingsFile)
						SettingsStore.SaveAll(settingsFile)

						settingsFile.WriteLine("</ApplicationSettings>")
					End Using
				Catch ex As Exception
					ErrorLog.WriteExceptionToLog(ex)

					' If any section throws, the partly written file is deleted rather than left
					' holding an incomplete document.
					FileService.DeleteFile(settingsIniPath, True)
				End Try
			End Try
		End SyncLock
	End Sub

	''' <summary>
	''' Rewrites every stored folder or path that lies under oldPath so it uses newPath instead,
	''' then saves the settings.
	''' </summary>
	Public Shared Sub RemapLibraryPaths(ByVal oldPath As FolderPath, ByVal newPath As FolderPath)
		DragDropUtil.RemapPath(AppSettings2.InitialFileOpenPath, oldPath, newPath)

		Dim folder As FolderPath

		For listIndex As Integer = 0 To SettingsHub.NavigatorSettings.ExpandedFolders(2).Count - 1
			DragDropUtil.RemapPath(SettingsHub.NavigatorSettings.ExpandedFolders(2)(listIndex), oldPath, newPath)
		Next

		For listIndex As Integer = 0 To SettingsHub.NavigatorSettings.ExpandedFolders(4).Count - 1
			DragDropUtil.RemapPath(SettingsHub.NavigatorSettings.ExpandedFolders(4)(listIndex), oldPath, newPath)
		Next

		DragDropUtil.RemapPath(SettingsHub.NavigatorSettings.FilteredFolders, oldPath, newPath)

		For i As Integer = 0 To SettingsHub.MainFormSettings.Tabs.Count - 1
			DragDropUtil.RemapPath(SettingsHub.MainFormSettings.Tabs(i).State.Folder, oldPath, newPath)
		Next

		DragDropUtil.RemapPath(AppSettings.WebLastFmSettings.ExcludeFolders, oldPath, newPath)
		DragDropUtil.RemapPath(AppSettings.AutoDjSettings.SourcePlaylistUrl, oldPath, newPath)
		DragDropUtil.RemapPath(AppSettings.AutoDjSettings.SourceFolders, oldPath, newPath)

		' The artwork folders are only reachable through getters and setters, so each is read,
		' remapped, and written back.
		folder = TagSettings.ArtworkSettings.GetArtistPictures()
		DragDropUtil.RemapPath(folder, oldPath, newPath)
		TagSettings.ArtworkSettings.SetArtistPictures(folder)

		folder = TagSettings.ArtworkSettings.GetSoundtrackPictures()
		DragDropUtil.RemapPath(folder, oldPath, newPath)
		TagSettings.ArtworkSettings.SetSoundtrackPictures(folder)

		DragDropUtil.RemapPath(RipSettings.FolderPath, oldPath, newPath)
		DragDropUtil.RemapPath(CodecLookup.EncoderFolder, oldPath, newPath)

		SaveSettings(Nothing)
	End Sub
End Class
