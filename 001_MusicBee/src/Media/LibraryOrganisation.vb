Imports MusicBee.Utils

Namespace Media

	''' <summary>Represents the properties of automatic library organisation.</summary>
	Friend Class LibraryOrganisation

#Region "Members"

		Public MusicOrganisation As FileOrganisation()
		Public AudioBookOrganisation As FileOrganisation()
		Public VideoOrganisation As FileOrganisation()

#End Region

#Region "Methods"

#Region "Properties"

		Public Function GetRules(ByVal category As MediaCategory) As FileOrganisation()
			Select Case category
				Case MediaCategory.Music : Return MusicOrganisation
				Case MediaCategory.AudioBook : Return AudioBookOrganisation
				Case MediaCategory.Video : Return VideoOrganisation
				' Other categories have no rules. An empty array lets callers loop zero times.
				Case Else : Return New FileOrganisation() {}
			End Select
		End Function

		Default Public ReadOnly Property PrimaryRootFolder(ByVal file As MediaFile, ByVal category As MediaCategory) As FolderLocation
			Get
				Dim rules As FileOrganisation() = GetRules(category)
				For i As Int32 = 0 To rules.Length - 1
					' The first enabled rule whose source root contains the file decides. With no
					' file, the first enabled rule decides. The result is empty when no rule is
					' enabled.
					If rules(i).Enabled AndAlso (file Is Nothing OrElse rules(i).FromRootFolderPath.IsParentOf(file.Url)) Then Return rules(i).FileNaming.RootFolderPath
				Next
				Return FolderLocation.Empty
			End Get
		End Property

#End Region

		Public Function IsAnyMissingTags(ByVal file As MediaFile, ByVal category As MediaCategory) As Boolean
			Dim template As FileNamingConvention = GetNamingTemplate(file.Url, category)
			If template Is Nothing Then Return False
			' No matching template means no tags can be missing.
			Return template.IsAnyMissingTags(file, file.IsVirtualFile)
		End Function

		Public Function IsRenameNeeded(ByVal file As MediaFile, ByVal category As MediaCategory) As Boolean
			' Only files whose storage type is Null are checked. Any other storage returns False.
			If file.Storage.StorageType <> StorageType.MassStorage Then Return False
			Return FileOrganisation.IsRenameNeeded(file, GetNamingTemplate(file.Url, category))
		End Function

		''' <summary>Returns the target file path for a specific file and given target category.</summary>
		''' <param name="category">The target category. It is also possible that the fileUrl points to the specfied file before reorganisation so to allow mapping to the current category.</param>
		''' <param name="ensureUnique">Whether to use the target file name or a variation to avoid any override of existing files.</param>
		Public Function GetFormatedUrl(ByVal file As MediaFile, ByVal category As MediaCategory, ByVal ensureUnique As Boolean) As Url
			' The file's current path selects the template.
			Return GetFormatedUrl(file, file.Url, category, ensureUnique)
		End Function

		''' <summary>Returns the target file path for a specific file and given target category.</summary>
		''' <param name="targetUrl">The Url of the file before reorganisation which is targeted mapped to the current category.</param>
		''' <param name="category">The target category. It is also possible that the fileUrl points to the specfied file before reorganisation so to allow mapping to the current category.</param>
		''' <param name="ensureUnique">Whether to use the target file name or a variation to avoid any override of existing files.</param>
		Public Function GetFormatedUrl(ByVal file As MediaFile, ByVal targetUrl As Url, ByVal category As MediaCategory, ByVal ensureUnique As Boolean) As Url

			Dim template As FileNamingConvention = GetNamingTemplate(targetUrl, category)
			' Without a usable template the file keeps its current path.
			If template Is Nothing OrElse (template.RootFolderPath.IsEmpty AndAlso template.Rules.Length = 0) Then Return file.Url
			' The truncation flag is not read back here.
			Return FileOrganisation.GetFormatedUrl(file, template, ensureUnique, False)

		End Function

		''' <summary>Gets the naming template for a target file based on its current path and the target category.</summary>
		Private Function GetNamingTemplate(ByVal fileUrl As Url, ByVal targetCategory As MediaCategory) As FileNamingConvention
			Dim rules As FileOrganisation() = GetRules(targetCategory)

			' for managed folder, only identify the folder if the file paths matches 'full'
			For i As Int32 = 0 To rules.Length - 1
				If rules(i).Enabled AndAlso rules(i).FileNaming.RootFolderPath.IsParentOf(fileUrl) Then Return rules(i).FileNaming
			Next

			' for other libraries
			For i As Int32 = 0 To rules.Length - 1
				If rules(i).Enabled AndAlso rules(i).FromRootFolderPath.IsParentOf(fileUrl) Then
					' A match whose destination equals that of the enabled first rule uses the
					' first rule's template, so files sharing a destination follow one naming
					' scheme.
					If i = 0 OrElse (rules(0).Enabled AndAlso rules(i).FileNaming.RootFolderPath = rules(0).FileNaming.RootFolderPath) Then Return rules(0).FileNaming
					Return rules(i).FileNaming
				End If
			Next

			' Returned when no enabled rule matches. Callers treat Nothing as no organisation.
			Return Nothing

		End Function

		Public Function GetReorganisationAssessment(ByVal file As MediaFile, ByVal targetCategory As MediaCategory) As ReorganisationAction
			' Replacement is not allowed here, so the target is made unique against existing
			' files.
			Return FileOrganisation.GetReorganisationAssessment(file, targetCategory, GetNamingTemplate(file.Url, targetCategory), False)
		End Function

#End Region

	End Class

End Namespace
