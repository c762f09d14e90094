' Decides where a library file should live under a naming template, then carries out the resulting
' moves, copies and tag saves. GetReorganisationAssessment checks the file and template, uses
' IsRenameNeeded and the shared GetFormatedUrl to choose a target url and action, and returns a
' ReorganisationAction. ExecuteReorganisation then works through a list of those actions and
' raises Begin, End and Error events for each list index. One renamedFiles list is shared by every
' move in a run and is committed in a Finally block, so renames recorded before a failure are
' still committed. An instance holds one rule: an on/off flag, the source root it applies to, and
' the naming convention that gives the target root and names.
Imports System.ComponentModel
Imports System.Threading
Imports MusicBee.Utils

Namespace Media

	''' <summary>Represents a library file location to folder and name maping.</summary>
	Friend Class FileOrganisation

#Region "Members"

		Public Enabled As Boolean
		''' <summary>Only allow file organization when file path includes this root folder.</summary>
		Public FromRootFolderPath As FolderLocation
		''' <summary>
		''' Supplies both the naming rules and the destination RootFolderPath used by the instance
		''' GetFormatedUrl.
		''' </summary>
		Public FileNaming As New FileNamingConvention

#End Region

#Region "Methods"

		Public NotOverridable Overrides Function ToString() As String
			' Always shows the pattern with ".mp3", whatever the file's real extension.
			Return "\" & Me.FileNaming.ToString() & ".mp3"
		End Function

#Region "Reorganisation"

		''' <summary>Gets whether a rename is needed for the file according to the naming template, ommitting differences related to the file's folder and extension.</summary>
		Public Shared Function IsRenameNeeded(ByVal file As MediaFile, ByVal template As FileNamingConvention) As Boolean

			' A missing template, or one with no root and no rules, gives nothing to rename
			' against.
			If template Is Nothing OrElse (template.RootFolderPath.IsEmpty AndAlso template.Rules.Length = 0) Then Return False

			' Formatting with the file's own extension means only folder and name differences
			' count.
			If template.GetFormatedUrl(template.RootFolderPath, file, file.Url.FilenameExtension, -1) = file.Url Then Return False

			' file saving extenstions where using what extensions is decided by the system app associated with the extension,
			' not assorted at reorganisation but need to ensure the reorganisation to the wrong file won't warned everytime
			Dim fileName As String = file.Url.Filename
			' Scans back from just before the last dot over digits, looking for a "_N" uniqueness
			' suffix. For "Song_12.mp3" the dot is at 7, so the scan starts at 6, skips '2' and
			' '1', and stops at index 4 on '_', which leaves the base name "Song". With no dot,
			' the start is -2 and the result is True.
			Dim underscoreIndex As Int32 = fileName.LastIndexOf("."c) - 1
			Do While underscoreIndex >= 0 AndAlso Char.IsDigit(fileName.Chars(underscoreIndex))
				underscoreIndex -= 1
			Loop
			If underscoreIndex < 0 OrElse fileName.Chars(underscoreIndex) <> "_"c Then Return True
			Dim extension As String = file.Url.FilenameExtension
			Dim newUrl As Url = template.GetFormatedUrl(template.RootFolderPath, file, extension, -1)
			' The file is only a numbered variant of its template name if stripping the suffix, in
			' the same folder, gives exactly the template url.
			If newUrl <> FileLocation.BuildUrl(file.Url.FolderPath, fileName.Substring(0, underscoreIndex) & extension) Then Return True
			' A variant is left alone while the template-named file exists; once that file is
			' gone, a rename is needed to take its place.
			Return Not StorageManager.FileExists(newUrl)

		End Function

		''' <summary>Gets a <see cref="ReorganisationAction"/> suggested to assort a file to a target category using the naming convention defined in the template.</summary>
		''' <param name="allowFileReplacement">Whether to optimized the assessment based on the assumption that the existing file will be replaced by the target file.</param>
		Public Shared Function GetReorganisationAssessment(ByVal file As MediaFile, ByVal targetCategory As MediaCategory, ByVal template As FileNamingConvention, _
		  ByVal allowFileReplacement As Boolean) As ReorganisationAction

			Dim assessment As New ReorganisationAction(file)
			' The checks run in order: missing file, web file, unusable template, then full
			' template assessment. Only the last one can set a renamed target.
			If file.IsMissing Then
				assessment.Issues = ReorganisationIssues.NotLocated
				assessment.IssuesMessage = Localisation.GetTranslation("Org.msg.nolo", "not located")
			ElseIf file.Url.Scheme = UrlScheme.Web Then
				assessment.Issues = ReorganisationIssues.WebFile
			ElseIf template Is Nothing OrElse (template.RootFolderPath.IsEmpty AndAlso template.Rules.Length = 0) Then

				If template Is Nothing Then
					assessment.Issues = ReorganisationIssues.NoTemplate
				Else
					assessment.Issues = ReorganisationIssues.EmptyTemplate
				End If
				' With no usable template, only a category change gives an action, and the file
				' keeps its current url.
				If file.Category <> targetCategory Then
					Select Case targetCategory
						Case MediaCategory.Music : assessment.Action = ReorganisationActions.MoveToMusic
						Case MediaCategory.AudioBook : assessment.Action = ReorganisationActions.MoveToAudiobooks
						Case MediaCategory.Video : assessment.Action = ReorganisationActions.MoveToVideo
					End Select
					assessment.TargetUrl = file.Url
				End If

			Else

				assessment.TemplateUsed = template
				' Missing tags are flagged in Issues but do not stop the assessment.
				If template.IsAnyMissingTags(file, False) Then
					Dim missingTags As String = ""
					For Each tag As TagCode In template.GetMissingTags(file)
						missingTags &= ", " & Fields.GetDisplayTitle(tag)
					Next
					' Substring(2) drops the leading ", " separator added by the loop.
					assessment.IssuesMessage = Localisation.GetTranslation("TM.msg.Mita", "missing tags:") & " " & missingTags.Substring(2)
					assessment.Issues = assessment.Issues Or ReorganisationIssues.MissingTag
				End If

				If Not IsRenameNeeded(file, template) Then
					assessment.TargetUrl = file.Url
				Else

					Dim isTruncated As Boolean
					' ensureUnique is the inverse of allowFileReplacement. When replacement is
					' allowed, the plain template url is kept even if a file already exists there.
					assessment.TargetUrl = GetFormatedUrl(file, template, Not allowFileReplacement, isTruncated)
					If isTruncated Then assessment.Issues = assessment.Issues Or ReorganisationIssues.LongFilename

					Select Case targetCategory
						' Category None means a plain folder move rather than a move into a
						' library category.
						Case MediaCategory.None : assessment.Action = ReorganisationActions.MoveToFolder
						Case MediaCategory.Music : assessment.Action = ReorganisationActions.MoveToMusic
						Case MediaCategory.AudioBook : assessment.Action = ReorganisationActions.MoveToAudiobooks
						Case MediaCategory.Video : assessment.Action = ReorganisationActions.MoveToVideo
					End Select

				End If

			End If

			Return assessment

		End Function

		''' <summary>Performs the reorganisation based on a list of suggested actions.</summary>
		Public Shared Sub ExecuteReorganisation(ByVal list As IList(Of ReorganisationAction), ByVal copyFiles As Boolean, ByVal allowReplaceExisting As Boolean)

			' Collects source and target url pairs from every move in this run, for a single
			' commit at the end.
			Dim renamedFiles As New List(Of KeyValuePair(Of Url, Url))()
			Try

				' import playlists first
				For i As Int32 = 0 To list.Count - 1
					' Playlists are imported in a first pass before any file is moved. A failed
					' import is reported and the pass continues.
					If list(i).Action = ReorganisationActions.AddPlaylist Then
						Dim url As Url = list(i).SourceUrl
						Try
							Library.Playlists.Import(url, Nothing)
						Catch ex As Exception
							RaiseEvent ErrorPlaylistReorganisation(url, ex)
						End Try
					End If
				Next

				For index As Int32 = 0 To list.Count - 1
					Dim assessment As ReorganisationAction = list(index)
					Try
						If assessment.Action <> ReorganisationActions.None Then

							' Begin is raised before the action, and End in the Finally block, so
							' every Begin gets a matching End even when the action throws.
							RaiseEvent BeginFileReorganisation(index)
							Dim file As MediaFile = assessment.File
							Try
								Select Case assessment.Action
									Case ReorganisationActions.MoveToMusic
										assessment.File = FileManager.MoveToLibrary(MediaCategory.Music, file, renamedFiles, Library.KeepOrganised AndAlso Library.Settings.CopySourceFiles, _
										 assessment.TargetUrl)
										MediaFileComparer.UpdateSortMapping(assessment.File, False, Nothing)
									Case ReorganisationActions.MoveToInbox : assessment.File = FileManager.MoveToLibrary(MediaCategory.Inbox, file, renamedFiles, False, Nothing)
									Case ReorganisationActions.MoveToPodcasts : assessment.File = SubscriptionManager.LinkFile(file, Nothing, False)
									Case ReorganisationActions.MoveToVideo : assessment.File = FileManager.MoveToLibrary(MediaCategory.Video, file, renamedFiles, False, assessment.TargetUrl)
									Case ReorganisationActions.MoveToAudiobooks : assessment.File = FileManager.MoveToLibrary(MediaCategory.AudioBook, file, renamedFiles, Library.KeepOrganised AndAlso Library.Settings.CopySourceFiles, _
									 assessment.TargetUrl)
									Case ReorganisationActions.MoveToFolder
										' An existing target is deleted only when replacement is
										' allowed. Otherwise the copy or move meets the existing
										' file.
										If allowReplaceExisting AndAlso StorageManager.FileExists(assessment.TargetUrl) Then StorageManager.DeleteFile(assessment.TargetUrl, False, True)
										If copyFiles Then
											' A copy leaves assessment.File pointing at the
											' original file.
											FileManager.CopyFile(file, assessment.TargetUrl, MediaCategory.None, Nothing)
										Else
											Dim oldCategory As MediaCategory = file.Category
											assessment.File = FileManager.MoveFile(file, assessment.TargetUrl, renamedFiles, MediaCategory.None, Nothing)
											' The move is made with MediaCategory.None, so a
											' file that came from the Inbox is put back in that
											' category.
											If oldCategory = MediaCategory.Inbox Then assessment.File.Category = MediaCategory.Inbox
										End If
									Case ReorganisationActions.UpdateRatingOnly
										' Only the Rating field is saved, and DisableFileUpdate is
										' set on the save information.
										Dim info As New FileSaveInformation(file, -1, False)
										info.DisableFileUpdate = True
										info.UpdatedFields = New TagCode() {TagCode.Rating}
										FileManager.SaveFile(info, True)
								End Select
							Finally
								RaiseEvent EndFileReorganisation(index)
							End Try

						End If
					Catch ex As ThreadAbortException : Catch ex As Exception
						Dim action As String = assessment.Action.ToString()
						' The error text includes the target url only for folder and music moves.
						If assessment.Action = ReorganisationActions.MoveToFolder OrElse assessment.Action = ReorganisationActions.MoveToMusic Then action &= " to " & assessment.TargetUrl
						RaiseEvent ErrorFileReorganisation(index, New Exception(action & " '" & ex.Message & "'", ex))
					End Try
				Next

				' Folder cleanup is reached only when the loop finishes; the commit below runs in
				' every case.
				FileManager.CleanUpOrganisedFolders()

			Finally

				FileManager.CommitRenamedFiles(renamedFiles)

			End Try

		End Sub

		''' <summary>
		''' These events are shared, so a handler receives the events of every reorganisation run.
		''' </summary>
		Public Shared Event BeginFileReorganisation(ByVal index As Int32)
		Public Shared Event ErrorFileReorganisation(ByVal index As Int32, ByVal ex As Exception)
		Public Shared Event ErrorPlaylistReorganisation(ByVal playlistUrl As Url, ByVal ex As Exception)
		Public Shared Event EndFileReorganisation(ByVal index As Int32)

#End Region

		Public Function GetFormatedUrl(ByVal file As MediaFile, ByVal ensureUnique As Boolean) As Url
			Dim i As Int32 = 0
			Do
				GetFormatedUrl = FileNaming.GetFormatedUrl(FileNaming.RootFolderPath, file, file.Url.FilenameExtension, -1)
				' The file's own current url is accepted even though it exists. That check is made
				' only on the unsuffixed name.
				If Not ensureUnique OrElse GetFormatedUrl = file.Url Then Return GetFormatedUrl
				' Candidates go plain, then "_1", "_2", and so on. The url is recomputed on each
				' pass, so suffixes never build up.
				If i > 0 Then GetFormatedUrl.Filename = GetFormatedUrl.FilenameWithoutExtension & "_" & i & GetFormatedUrl.FilenameExtension
				i += 1

			Loop While StorageManager.FileExists(GetFormatedUrl)
		End Function

		''' <summary>
		''' Unlike the instance version, this does not accept the file's own url. When ensureUnique
		''' is set, a file already at its target gets a "_1" variant, and isTruncated reflects the
		''' last formatting pass.
		''' </summary>
		Public Shared Function GetFormatedUrl(ByVal file As MediaFile, ByVal template As FileNamingConvention, ByVal ensureUnique As Boolean, ByRef isTruncated As Boolean) As Url
			Dim i As Int32 = 0
			Do
				GetFormatedUrl = template.GetFormatedUrl(template.RootFolderPath, file, file.Url.FilenameExtension, -1, isTruncated)
				If Not ensureUnique Then Return GetFormatedUrl
				If i > 0 Then GetFormatedUrl.Filename = GetFormatedUrl.FilenameWithoutExtension & "_" & i & GetFormatedUrl.FilenameExtension
				i += 1
			Loop While StorageManager.FileExists(GetFormatedUrl)
		End Function

#End Region

	End Class
End Namespace
