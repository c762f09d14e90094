' Settings are loaded at startup and saved as an XML settings file. LoadSettings finds the data
' folder (portable or per-user), restores the file from its .bak copy when needed, and can fall
' back to files in the deprecated format. If no usable file remains, it falls back to a
' language-selection dialog. LoadSettingsFile and SaveSettings send one ApplicationSettings or
' writer through the same fixed sequence of settings classes. The shared flags record the outcome
' so that other code can check how initialisation went.
Namespace Settings

	''' <summary>
	''' Represents the user configuration files.
	''' </summary>
	Friend Class UserConfiguration

		''' <summary>
		''' Cleared only when the main settings file fails to load, even if the backup then loads.
		''' </summary>
		Public Shared SettingsFileIsValid As Boolean = True
		Public Shared SettingsInitialisationCompleted As Boolean = False
		''' <summary>
		''' Set when a deprecated-format settings pair was found and used instead of
		''' MusicBee3Settings.ini.
		''' </summary>
		Public Shared IsV25Upgrade As Boolean = False
		''' <summary>
		''' True when no settings file could be found or loaded, meaning the welcome path is taken.
		''' </summary>
		Public Shared IsFirstInitialisation As Boolean = False

#Region "Get Settings"
		''' <summary>
		''' Returns True once some settings have been loaded, or False if every route failed or the
		''' welcome dialog was cancelled. SettingsInitialisationCompleted is set on every exit.
		''' </summary>
		Public Shared Function LoadSettings() As Boolean

			Try

				' Portable mode is decided only by whether the portable data folder exists, and it
				' redirects both data paths to that folder.
				EnvironmentSettings.PortableMode = Win32.NativeIO.Directory.Exists(EnvironmentSettings.PortableAppDataPath)

				Dim settingsUrl As Url
				Dim settingsExist As Boolean

				If EnvironmentSettings.PortableMode Then
					settingsUrl = FileLocation.BuildUrl(EnvironmentSettings.PortableAppDataPath, "MusicBee3Settings.ini")
					EnvironmentSettings.ApplicationDataPath = EnvironmentSettings.PortableAppDataPath
					EnvironmentSettings.LocalApplicationDataPath = EnvironmentSettings.ApplicationDataPath

					Dim backupUrl = FileLocation.BuildUrl(EnvironmentSettings.PortableAppDataPath, "MusicBee3Settings.bak")
					If Win32.NativeIO.File.Exists(settingsUrl) Then
						settingsExist = True
					ElseIf Win32.NativeIO.File.Exists(backupUrl) Then
						Win32.NativeIO.File.Copy(backupUrl, settingsUrl, False, False)
						settingsExist = True
					Else
						settingsExist = False
					End If
				Else
					EnvironmentSettings.ApplicationDataPath = FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.ApplicationData), "MusicBee")
					EnvironmentSettings.LocalApplicationDataPath = FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.LocalApplicationData), "MusicBee")
					settingsUrl = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "MusicBee3Settings.ini")

					Dim backupUrl = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "MusicBee3Settings.bak")
					If Win32.NativeIO.File.Exists(settingsUrl) Then
						settingsExist = True
					ElseIf Win32.NativeIO.File.Exists(backupUrl) Then
						Win32.NativeIO.File.Copy(backupUrl, settingsUrl, False, False)
						settingsExist = True
					Else
						settingsExist = False
					End If
				End If

				' Built before TryLoadDepecatedStartupSettings can reassign settingsUrl, so
				' recovery below always looks for MusicBee3Settings.bak in the normal data folder.
				Dim backupSettingsUrl As Url = settingsUrl
				backupSettingsUrl.Filename = "MusicBee3Settings.bak"

				IsFirstInitialisation = Not settingsExist
				EnvironmentConfiguration.OriginalSettingsPath = EnvironmentSettings.ApplicationDataPath

				' The deprecated-format files are tried only when neither the .ini nor the .bak
				' exists. On success, settingsUrl now points at the deprecated file, which is
				' loaded through the normal path.
				If IsFirstInitialisation AndAlso TryLoadDepecatedStartupSettings(settingsUrl) Then
					IsV25Upgrade = True
					settingsExist = True
					IsFirstInitialisation = False
				End If

				If settingsExist Then
					Try
						LoadSettingsFile(settingsUrl, Nothing)
						Return True

					Catch ex As Exception
						SettingsFileIsValid = False

						ErrorHandler.LogError(ex)

						Try
							' The bad file is renamed with a UTC timestamp, for example
							' MusicBee3Settings_corrupted_20240101120000.ini, so repeated failures
							' do not overwrite each other. A failed rename is ignored.
							Win32.NativeIO.File.Move(settingsUrl, FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "MusicBee3Settings_corrupted_" & Date.UtcNow.ToString("yyyyMMddHHmmss") & ".ini"), False)
						Catch
						End Try

						If Win32.NativeIO.File.Exists(backupSettingsUrl) Then
							' Overwrite is enabled because the rename above may have failed and
							' left the corrupt file in place.
							Win32.NativeIO.File.Copy(backupSettingsUrl, settingsUrl, True, False)

							Try
								LoadSettingsFile(settingsUrl, Nothing)
								Return True

							Catch
							End Try
						End If

						' Both the file and its backup failed, so the run is treated as a first
						' start and continues to the welcome dialog.
						IsFirstInitialisation = True

					End Try
				End If

				Try
					Using welcomeDialog As New WelcomeDialogLanguage
						If welcomeDialog.ShowDialog() = DialogResult.OK Then
							' An empty Url with an explicit language loads the defaults, and the
							' chosen language takes priority over any stored SystemLanguage.
							LoadSettingsFile(Url.Empty, welcomeDialog.SelectedLanguage)
							Return True
						End If
					End Using
				Catch ex As Exception
					ErrorHandler.ReportError(ex, Nothing)
				End Try

			Catch ex As Exception
				ErrorHandler.LogError(ex)
			Finally
				SettingsInitialisationCompleted = True
			End Try

			Return False

		End Function

		''' <summary>
		''' The language is set and Localisation loaded before any settings class reads its values.
		''' The class order here matches the write order in SaveSettings.
		''' </summary>
		Private Shared Sub LoadSettingsFile(ByVal settingsUrl As Url, Optional ByVal language As String = Nothing)

			Dim appSettings As New ApplicationSettings(settingsUrl, False, Nothing)

			If language IsNot Nothing Then
				GuiSettings.Language = language
			Else
				GuiSettings.Language = appSettings.GetString("SystemLanguage")
			End If

			Localisation.Load(GuiSettings.Language)

			EnvironmentConfiguration.Load(appSettings)
			GuiSettings.Load(appSettings)
			LayoutConfiguration.Load(appSettings)
			PanelConfiguration.Load(appSettings)
			OrganisationSettings.Load(appSettings)
			PlayerSettings.Load(appSettings)
			ServicesConfiguration.Load(appSettings)
			TaggingSettings.Load(appSettings)
			AlbumGroupingOptions.Load(appSettings)
			FileConversionSettings.Load(appSettings)
			RipSettings.Load(appSettings)
			BurnSettings.Load(appSettings)
			StorageSettings.Load(appSettings)
			DialogWindowConfiguration.Load(appSettings)

		End Sub

		''' <summary>
		''' Needs StartupSettings.ini and MusicBeeSettings.ini together. It applies the values from
		''' the startup file directly to the settings classes. On success it redirects settingsUrl
		''' to the deprecated file and returns True. Any exception is logged and gives False.
		''' </summary>
		Private Shared Function TryLoadDepecatedStartupSettings(ByRef settingsUrl As Url) As Boolean

			Dim appDataUrl As FolderLocation
			Dim startupSettingsUrl As Url
			Dim deprecatedSettingsUrl As Url

			' In portable mode, ApplicationDataPath has already been set to the portable folder by
			' LoadSettings.
			If EnvironmentSettings.PortableMode Then
				startupSettingsUrl = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "StartupSettings.ini")
				deprecatedSettingsUrl = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "MusicBeeSettings.ini")
			Else
				appDataUrl = FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.ApplicationData), "MusicBee")
				startupSettingsUrl = FileLocation.BuildUrl(appDataUrl, "StartupSettings.ini")
				deprecatedSettingsUrl = FileLocation.BuildUrl(appDataUrl, "MusicBeeSettings.ini")
			End If

			If Win32.NativeIO.File.Exists(startupSettingsUrl) AndAlso Win32.NativeIO.File.Exists(deprecatedSettingsUrl) Then
				Try
					' Picks the separator the current culture does not use. For example, under a
					' culture with a comma, a stored 10.5 contains the other separator and becomes
					' 10,5 before parsing.
					Dim decimalSeparator As Char = If(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = ",", "."c, ","c)

					Dim fontName As String = Nothing
					Dim fontSize As Single = 0
					Dim fontStyleValue As [Enum] = FontStyle.Regular

					For Each field As XmlField In XmlParser.Load(startupSettingsUrl)
						Select Case field.Id
							Case "SettingsPath"
								EnvironmentConfiguration.OriginalSettingsPath = New FolderLocation(field.Value)
								' A portable copy whose recorded settings folder differs from
								' where it now runs gets a path remap, so stored absolute paths
								' resolve inside the new folder.
								If EnvironmentSettings.PortableMode AndAlso EnvironmentConfiguration.OriginalSettingsPath <> EnvironmentSettings.ApplicationDataPath Then
									EnvironmentSettings.PortableUrlResolver.EnableRemap(EnvironmentConfiguration.OriginalSettingsPath, EnvironmentSettings.ApplicationDataPath)
								End If
							Case "LibraryPath"
								EnvironmentConfiguration.StartupLibraryPath = CType(EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(field.Value), FolderLocation)
							Case "KnownLibraryPaths.string"
								EnvironmentConfiguration.KnownLibraryPaths.Add(EnvironmentSettings.PortableUrlResolver.GetAbsolutePath(field.Value))
							Case "PromptLibrarySelection"
								' A value that fails to parse leaves the target at False, because
								' TryParse writes its default on failure.
								Boolean.TryParse(field.Value, EnvironmentConfiguration.PromptLibrarySelection)
							Case "DefaultFontFamily"
								fontName = field.Value
							Case "DefaultFontSize"
								If (field.Value.IndexOf(decimalSeparator) <> -1) Then field.Value = field.Value.Replace(decimalSeparator, Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
								Single.TryParse(field.Value, fontSize)
							Case "DefaultFontStyle"
								EnumHelper.TryParse(GetType(FontStyle), field.Value, fontStyleValue)
							Case "ProgressBarLocation"
								Dim progressTypeValue As Integer
								If Integer.TryParse(field.Value, progressTypeValue) Then PanelConfiguration.MainPlayer.ProgressType = CType(progressTypeValue, ProgressBarType)
							Case "UseNativeWindow"
								GuiSettings.UseNativeWindowBorders = String.Compare(field.Value, "True", StringComparison.OrdinalIgnoreCase) = 0
						End Select
					Next

					' Upgraded settings always switch to this skin file.
					GuiSettings.SkinFilename = "MusicBee3.xmlc"

					' A font is built only when both a name and a positive size were read. Invalid
					' font arguments leave DefaultFont as Nothing.
					If Not String.IsNullOrEmpty(fontName) AndAlso fontSize > 0 Then
						Try
							GuiSettings.DefaultFont = New Font(fontName, fontSize, CType(fontStyleValue, FontStyle), GraphicsUnit.Point)
						Catch
							GuiSettings.DefaultFont = Nothing
						End Try
					End If

					settingsUrl = deprecatedSettingsUrl
					Return True

				Catch ex As Exception
					ErrorHandler.LogMessage("Unable to load settings file: " & startupSettingsUrl & Environment.NewLine & ex.Message)
				End Try
			End If

			Return False

		End Function
#End Region

#Region "Save Settings"

		''' <summary>
		''' saveLock serialises saves from any thread. backupDone makes the backup happen only once
		''' per process.
		''' </summary>
		Private Shared ReadOnly saveLock As New Object
		Private Shared backupDone As Boolean = False

		Public Shared Sub SaveSettings()

			SyncLock saveLock
				Dim settingsUrl As Url = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "MusicBee3Settings.ini")
				Dim backupUrl As Url = FileLocation.BuildUrl(EnvironmentSettings.ApplicationDataPath, "MusicBee3Settings.bak")

				If Not backupDone Then
					' The first save of a run moves the file loaded at startup to .bak, so later
					' saves in the same run never replace that known-good copy.
					If Win32.NativeIO.File.Exists(settingsUrl) Then Media.MassStorage.ReplaceFile(settingsUrl, backupUrl, True)
					backupDone = True
				End If

				Try
					' The file is written in place after the one-time backup. The settings classes
					' must write in the same order that LoadSettingsFile reads them.
					Using xmlWriter As New XmlStreamWriter(settingsUrl)
						xmlWriter.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
						xmlWriter.WriteLine("<ApplicationSettings xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")

						EnvironmentConfiguration.Save(xmlWriter)
						GuiSettings.Save(xmlWriter)
						LayoutConfiguration.Save(xmlWriter)
						PanelConfiguration.Save(xmlWriter)
						OrganisationSettings.Save(xmlWriter)
						PlayerSettings.Save(xmlWriter)
						ServicesConfiguration.Save(xmlWriter)
						TaggingSettings.Save(xmlWriter)
						AlbumGroupingOptions.Save(xmlWriter)
						FileConversionSettings.Save(xmlWriter)
						RipSettings.Save(xmlWriter)
						BurnSettings.Save(xmlWriter)
						StorageSettings.Save(xmlWriter)
						DialogWindowConfiguration.Save(xmlWriter)

						xmlWriter.WriteLine("</ApplicationSettings>")
					End Using

				Catch ex As Exception
					ErrorHandler.LogError(ex)
					' If writing fails, the partial file is deleted, so the next start restores
					' from .bak instead of loading a truncated file.
					Media.StorageManager.DeleteFile(settingsUrl, False, True)
				End Try
			End SyncLock

		End Sub
#End Region

		''' <summary>
		''' Rewrites every stored path that starts with fromPath so that it starts with toPath, then
		''' saves immediately so the moved paths survive a restart.
		''' </summary>
		Public Shared Sub UpdatePathDependentSettings(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
			Media.FileHelper.SetPath(EnvironmentConfiguration.InitialFileOpenPath, fromPath, toPath)
			' Only the expanded-folder lists at indexes 2 and 4 are rewritten.
			For i As Integer = 0 To PanelConfiguration.Navigator.InitialExpandedFolders(2).Count - 1
				Media.FileHelper.SetPath(PanelConfiguration.Navigator.InitialExpandedFolders(2)(i), fromPath, toPath)
			Next
			For i As Integer = 0 To PanelConfiguration.Navigator.InitialExpandedFolders(4).Count - 1
				Media.FileHelper.SetPath(PanelConfiguration.Navigator.InitialExpandedFolders(4)(i), fromPath, toPath)
			Next
			Media.FileHelper.SetPath(PanelConfiguration.Navigator.FilteredFolders, fromPath, toPath)
			For i As Integer = 0 To PanelConfiguration.MainForm.InitialTabs.Count - 1
				Media.FileHelper.SetPath(PanelConfiguration.MainForm.InitialTabs(i).ContentLocation.Url, fromPath, toPath)
			Next
			Media.FileHelper.SetPath(PlayerSettings.Scrobbling.ExcludeFolders, fromPath, toPath)
			Media.FileHelper.SetPath(PlayerSettings.AutoDj.SourcePlaylistUrl, fromPath, toPath)
			Media.FileHelper.SetPath(PlayerSettings.AutoDj.SourceFolders, fromPath, toPath)
			Media.FileHelper.SetPath(PlayerSettings.List.SavedTrackOriginFolder.Url, fromPath, toPath)
			Media.FileHelper.SetPath(PlayerSettings.List.SavedTrackUrl, fromPath, toPath)
			Media.FileHelper.SetPath(TaggingSettings.Artwork.ArtistPicturesLocation, fromPath, toPath)
			Media.FileHelper.SetPath(TaggingSettings.Artwork.SoundtrackPicturesLocation, fromPath, toPath)
			Media.FileHelper.SetPath(RipSettings.BaseTargetFolderPath, fromPath, toPath)

			Media.FileHelper.SetPath(FileConversionSettings.OutputToFolder, fromPath, toPath)

			SaveSettings()

		End Sub

	End Class

End Namespace
