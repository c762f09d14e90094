' Shared command handlers for the main application: running a configured external tool or editor
' on files, capitalising name-like tags, resetting play and skip counters, running the tag remover
' dialog, and setting love/ban ratings. Most follow the same path: a Yes/No prompt that defaults
' to No, the file changes, a save, an OnNotifyFilesUpdated call so views refresh, and a count of
' updated tracks. The nested LastFmSync class starts loved-track and play-count synchronisation
' through PlayCountHelper and handles the completion callbacks it passes in. Love/ban changes also
' go to Last.fm and the skip list, and each file's change is rolled back if any step fails.
Imports System.Threading
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend Class MusicBeeApplication
    Partial Public Class Commands

#Region "External Tools"

        ''' <summary>
        ''' Runs the tool in the given slot once per file, or once for the whole selection when its
        ''' parameters contain the quoted "&lt;urls&gt;" token. It launches nothing if the slot has
        ''' no tool location, or if any file is a SoundCloud stream without a download URL.
        ''' </summary>
        Private Shared Sub InvokeExternalTool(ByVal toolIndex As Integer, ByVal files As IList(Of MediaFile))
            If EnvironmentConfiguration.ExternalTools.ToolLocation(toolIndex).IsEmpty Then
                ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Neshbc-sPS", "No external service has been configured - see Preferences/ Services to set up one."))
                Return
            End If

            For Each file As MediaFile In files
                If file.Alert = MediaFileAlert.SoundCloudIndicator AndAlso file(TagCode.FileDownloadUrl).Length = 0 Then
                    ConfirmationDialog.ShowInformation("Send to external tools is disabled for non-downloadable SoundCloud streams.")
                    Return
                End If
            Next

            Dim externalToolParameters As String = EnvironmentConfiguration.ExternalTools.ToolParameters(toolIndex)
            Dim evaluatedValues As String = ""

            ' The match includes the surrounding quotes, so the token is 8 characters long, which
            ' is why the text resumes at urlsIndex + 8. A ChrW(1) marker takes its place, and the
            ' quoted, space-separated URL list is built to fill it. For example, -x "<urls>" with
            ' files a.mp3 and b.mp3 becomes -x followed by the marker, which is later replaced
            ' with "a.mp3" "b.mp3".
            Dim urlsIndex As Integer = externalToolParameters.IndexOf("""<urls>""", StringComparison.OrdinalIgnoreCase)
            If urlsIndex <> -1 Then
                externalToolParameters = externalToolParameters.Substring(0, urlsIndex) & ChrW(1) & externalToolParameters.Substring(urlsIndex + 8)
                For i As Integer = 0 To files.Count - 1
                    If i > 0 Then evaluatedValues &= " "
                    evaluatedValues &= """" & files(i).Url & """"
                Next

                ' All the URLs are already in one argument string, so the list is cut to its first
                ' file and the tool starts only once; any tags in the parameters are then taken
                ' from that first file.
                files = New MediaFile() {files(0)}
            End If

            For Each file As MediaFile In files
                Using process As New Process
                    ' prepare the process to run
                    process.StartInfo.WorkingDirectory = Win32.NativeIO.ToSystemPath(EnvironmentConfiguration.ExternalTools.ToolLocation(toolIndex).FolderPath)
                    process.StartInfo.FileName = Win32.NativeIO.ToSystemPath(EnvironmentConfiguration.ExternalTools.ToolLocation(toolIndex))
                    ' Quotes are swapped for NullChar during formatting and restored afterwards,
                    ' so the formatter never sees them. The URL list replaces the marker last, and
                    ' the paths go to the tool in the system's form.
                    process.StartInfo.Arguments = Win32.NativeIO.ToSystemPath(NamingConvention.GetFormatedValue(externalToolParameters.Replace(""""c, ControlChars.NullChar), file, False).Replace(ControlChars.NullChar, """"c).Replace(ChrW(1), evaluatedValues))
                    process.StartInfo.CreateNoWindow = True
                    process.StartInfo.UseShellExecute = True

                    ' start the process
                    process.Start()

                    ' When the slot is set to wait, each run ends before the next file's run
                    ' starts; otherwise every run is started without waiting.
                    If EnvironmentConfiguration.ExternalTools.ToolWaitForExit(toolIndex) Then
                        process.WaitForExit()
                    End If
                End Using
            Next
        End Sub

        ''' <summary>
        ''' Opens one file in the configured editor, passing its system-form path in quotes so that
        ''' spaces in the path are kept. Returns True once the process has started. A
        ''' ThreadAbortException returns False with no message, and any other failure shows an error
        ''' naming the editor's file and returns False.
        ''' </summary>
        Private Shared Function InvokeExternalEditor([file] As MediaFile) As Boolean
            Try
                Using process As New Process
                    ' prepare the process to run
                    process.StartInfo.WorkingDirectory = Win32.NativeIO.ToSystemPath(EnvironmentConfiguration.ExternalTools.EditorLocation.FolderPath)
                    process.StartInfo.FileName = Win32.NativeIO.ToSystemPath(EnvironmentConfiguration.ExternalTools.EditorLocation)
                    process.StartInfo.Arguments = """" & Win32.NativeIO.ToSystemPath(file.Url) & """"
                    process.StartInfo.CreateNoWindow = True
                    process.StartInfo.UseShellExecute = True

                    ' start the process
                    process.Start()
                End Using
                Return True
            Catch ex As ThreadAbortException
                ' do nothing
            Catch
                ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.Uti", "Unable to invoke '{0}'"), EnvironmentConfiguration.ExternalTools.EditorLocation.Filename))
            End Try

            Return False
        End Function

#End Region

#Region "Capitalise Tags"

        ''' <summary>
        ''' Title-cases eleven name-like tags on copies of the consolidated files after
        ''' confirmation, and saves only the copies that changed, all under one undo batch.
        ''' </summary>
        Private Shared Sub CapitaliseTags(ByVal files As List(Of MediaFile))
            Dim hasUpdatedFiles As Boolean = False
            If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Main.msg.CtflowiAAT", "Capitalise the first letter of words in Artist, Album, Track Name, etc. for the {0}?", files.Count, "{0}"), StringHelper.GetCountPrompt(ItemType.SelectedFile, files.Count)), MessageBoxButtons.YesNo, DialogResult.No) = DialogResult.Yes Then
                Dim batchId As Integer = TagUndoManager.GetNextBatchId(Localisation.GetTranslation("Main.menu.Capitalise", "Capitalise"))
                Dim fileSaveInfoList As New List(Of FileSaveInformation)
                For Each file As MediaFile In FileHelper.GetConsolidatedFiles(files)
                    ' Edits go to the clone returned here, which the save information below wraps.
                    file = file.Clone

                    Dim saveInfo As New FileSaveInformation(file, batchId, True)

                    ' Or, not OrElse, evaluates every operand, so all eleven fields are
                    ' capitalised even after an earlier one reports a change; the file is queued
                    ' when at least one of them changed.
                    If hasUpdatedFiles Or
                        CapitaliseField(file, TagCode.Artist) Or
                        CapitaliseField(file, TagCode.Album) Or
                        CapitaliseField(file, TagCode.AlbumArtist) Or
                        CapitaliseField(file, TagCode.Composer) Or
                        CapitaliseField(file, TagCode.Conductor) Or
                        CapitaliseField(file, TagCode.Grouping) Or
                        CapitaliseField(file, TagCode.Lyricist) Or
                        CapitaliseField(file, TagCode.Publisher) Or
                        CapitaliseField(file, TagCode.Occasion) Or
                        CapitaliseField(file, TagCode.Mood) Or
                        CapitaliseField(file, TagCode.Title) Then
                        fileSaveInfoList.Add(saveInfo)
                    End If
                Next

                FileManager.SaveFiles(fileSaveInfoList, True)

                ' The notification uses the caller's list rather than the clones, with
                ' TagCode.None because no single field is named.
                OnNotifyFilesUpdated(files, TagCode.None, False)

                ' Counts only files with a changed field, so 3 of 10 selected may be reported.
                FileHelper.ShowNumberOfTracksUpdated(fileSaveInfoList.Count)
            End If
        End Sub

        ''' <summary>
        ''' Writes the field back only when Capitalise alters it, and returns True in that case so
        ''' the caller knows the file needs saving.
        ''' </summary>
        Private Shared Function CapitaliseField(ByVal file As MediaFile, ByVal field As TagCode) As Boolean
            Dim capitalisedValue As String = StringHelper.Capitalise(file(field))
            If capitalisedValue <> file(field) Then
                file(field) = capitalisedValue
                Return True
            End If

            Return False
        End Function

#End Region

#Region "Reset Counters"

        ''' <summary>
        ''' Zeroes the play count, the skip count or both. The prompt names the play count field
        ''' when resetPlayCount is set, and the skip count field otherwise.
        ''' </summary>
        Private Shared Sub ResetFilePlayCounters(ByVal files As List(Of MediaFile), ByVal resetPlayCount As Boolean, ByVal resetSkipCount As Boolean)
            If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Main.msg.RtCtzft", "Reset the '{0}' to zero for the {1}?", files.Count, "{1}"), Fields.GetDisplayTitle(If(resetPlayCount, TagCode.FilePlayCount, TagCode.FileSkipCount)), StringHelper.GetCountPrompt(ItemType.SelectedFile, files.Count)), MessageBoxButtons.YesNo, DialogResult.No) = DialogResult.Yes Then
                For Each file As MediaFile In files
                    ' The file is refreshed before its counters change, and the new values are
                    ' stored through UpdateCachedAttributes rather than a tag save.
                    FileManager.RefreshFile(file)

                    If resetPlayCount Then file.PlayCount = 0
                    If resetSkipCount Then file.SkipCount = 0

                    FileManager.UpdateCachedAttributes(file, False)
                Next

                ' With both flags set, only FilePlayCount is named in the notification. The
                ' reported count is every file in the list, including files whose counters were
                ' already zero.
                OnNotifyFilesUpdated(files, If(resetPlayCount, TagCode.FilePlayCount, TagCode.FileSkipCount), False)
                FileHelper.ShowNumberOfTracksUpdated(files.Count)
            End If
        End Sub

#End Region

#Region "Tag Remover"

        ''' <summary>
        ''' The dialog does the removal. Views are refreshed and its UpdatedFileCount reported only
        ''' when it closes with OK.
        ''' </summary>
        Private Shared Sub OpenTagRemover(ByVal files As List(Of MediaFile))
            Using dialog As New TagRemoverDialog
                dialog.Load(files)

                If dialog.ShowDialog(ActiveWindow) = DialogResult.OK Then
                    OnNotifyFilesUpdated(files, TagCode.None, False)
                    FileHelper.ShowNumberOfTracksUpdated(dialog.UpdatedFileCount)
                End If
            End Using
        End Sub

#End Region

#Region "Lyrics"

        Private Shared Sub SetLyricsEnlargedFont(ByVal enlarge As Boolean)
            MusicBeeMain.SetLyricsEnlargedFont(enlarge)
            DialogWindows.SetLyricsEnlargedFont(enlarge)
        End Sub

#End Region

#Region "Last.fm Sync"

        ''' <summary>
        ''' Starts Last.fm synchronisations through PlayCountHelper and handles their completion
        ''' callbacks, which receive an untyped parameters object.
        ''' </summary>
        Private Class LastFmSync

            ''' <summary>
            ''' Needs a stored Last.fm username and a Yes to the prompt before the sync starts; its
            ''' result arrives in OnSyncLovedTracksCompleted.
            ''' </summary>
            Public Shared Sub SyncLastFmLovedTracks()
                If String.IsNullOrEmpty(WebServices.LastFm.Username) Then
                    ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Yntlolaeyu", "You need to log onto last.fm and enter your username and password first"))
                ElseIf ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Main.msg.SltfLtyML", "Synchronise loved tracks from Last.fm to your Music Library?"), MessageBoxButtons.YesNo, DialogResult.No) = DialogResult.Yes Then
                    PlayCountHelper.SyncLovedTracks(AddressOf OnSyncLovedTracksCompleted)
                End If
            End Sub

            Public Shared Sub OnSyncLovedTracksCompleted(ByVal parameters As Object)
                ' A Nothing result, or a list with at least one file, invalidates the shown
                ' content; only an empty list skips that refresh. The status text is set in every
                ' case.
                If parameters Is Nothing OrElse DirectCast(parameters, List(Of MediaFile)).Count > 0 Then
                    MusicBeeMain.OnNotifyContentInvalidated(Nothing)
                End If

                MusicBeeMain.StatusActivityText = Localisation.GetTranslation("Main.msg.Ltsc", "Loved track synchronisation completed.")
            End Sub

            ''' <summary>
            ''' With showPrompt False, both the username check and the confirmation are skipped and
            ''' the sync starts at once.
            ''' </summary>
            Public Shared Sub SyncPlayCountLastFm(ByVal showPrompt As Boolean)
                If showPrompt Then
                    If String.IsNullOrEmpty(WebServices.LastFm.Username) Then
                        ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Yntlolaeyu", "You need to log onto last.fm and enter your username and password first"))
                        Exit Sub
                    End If

                    If ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Main.msg.Stpcfamtiy", "Set the play count for all matching tracks in your library to the play count from your Last.fm profile?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                        Exit Sub
                    End If
                End If

                PlayCountHelper.SyncPlayCount(AddressOf OnSyncPlayCountCompleted)
            End Sub

            Private Shared Sub OnSyncPlayCountCompleted(ByVal parameters As Object)
                ' The parameters are an Object array: element 0 is the list of updated files, and
                ' element 1 is an exception or Nothing.
                Dim arguments As Object() = DirectCast(parameters, Object())
                Dim files As List(Of MediaFile) = DirectCast(arguments(0), List(Of MediaFile))
                ' An error is shown only when nothing was updated. An empty list with no exception
                ' just reports zero tracks in the status text.
                If files.Count = 0 Then
                    Dim ex As Exception = DirectCast(arguments(1), Exception)
                    If ex IsNot Nothing Then
                        ErrorHandler.LogError(ex)
                        ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Utctpcs", "Unable to complete the play count synchronisation:") & Environment.NewLine & ex.Message)
                    End If
                Else
                    OnNotifyFilesUpdated(files, TagCode.FilePlayCount, False)
                End If

                MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("Main.msg.Pcshc-u", "Play count synchronisation has completed - {0} updated."), StringHelper.GetCountPrompt(ItemType.Track, files.Count))
            End Sub

        End Class

#End Region

#Region "Love Ban"

        ''' <summary>
        ''' Toggles love (isLove True) or ban on each file, then saves it, refreshes views, and
        ''' updates Last.fm and the skip list. Virtual files and radio stations are skipped, and a
        ''' failure on one file restores its previous value without stopping the loop.
        ''' </summary>
        Public Shared Sub SetLoveBanStatus(ByVal files As IList(Of MediaFile), ByVal isLove As Boolean)
            Dim revertSettings As String = Nothing
            Dim hasVirtualFiles As Boolean = False

            For Each file As MediaFile In files
                If file.IsVirtualFile Then
                    hasVirtualFiles = True
                    Continue For
                End If

                If file.IsRadioStation Then
                    Continue For
                End If

                Dim currValue As String = file(TagCode.RatingLoveBan)
                ' Each file gets its own undo batch, and only the love/ban field is marked as
                ' updated.
                Dim saveInfo As New FileSaveInformation(file, TagUndoManager.GetNextBatchId("Set Love/Ban"), True)
                saveInfo.UpdatedFields = New TagCode() {TagCode.RatingLoveBan}

                ' update

                Try
                    Dim newValue As String

                    If isLove Then    ' a love/unlove
                        ' Love replaces a ban ("B" becomes "L"), and an existing "L" is cleared.
                        newValue = If(file(TagCode.RatingLoveBan) = "L", "", "L")
                    Else    ' a ban/unban
                        ' Ban works the same way: "B" is cleared, and "L" or an empty value
                        ' becomes "B".
                        newValue = If(file(TagCode.RatingLoveBan) = "B", "", "B")
                    End If

                    SyncLock file
                        file(TagCode.RatingLoveBan) = newValue
                    End SyncLock

                    FileManager.SaveFile(saveInfo, True)

                    MusicBeeApplication.Invoke(New MethodInvoker(Sub() OnNotifyFilesUpdated(New MediaFile() {file}, TagCode.RatingLoveBan, False)))

                    ' update last.fm

                    If file.TagHasValue(TagCode.Artist) AndAlso file.TagHasValue(TagCode.Title) AndAlso Not String.IsNullOrEmpty(WebServices.LastFm.Username) Then
                        ' A switch between love and ban first withdraws the previous rating on
                        ' Last.fm before the new one is sent.
                        If (newValue = "B" AndAlso currValue = "L") OrElse (newValue = "L" AndAlso currValue = "B") Then
                            WebServices.LastFm.SetRating(file(TagCode.Artist), file(TagCode.Title), If(isLove, LastFmRating.Ban, LastFmRating.Love), True)
                        End If

                        ' The last argument is True when the value was toggled off, so the rating
                        ' is withdrawn rather than set. Unloving a track whose currValue is "L"
                        ' sends Love with True. Loving a banned track first withdraws Ban on the
                        ' line above, then sends Love with False.
                        WebServices.LastFm.SetRating(file(TagCode.Artist), file(TagCode.Title), If(isLove, LastFmRating.Love, LastFmRating.Ban), newValue.Length = 0)
                    End If

                    ' skip operation

                    If Not isLove OrElse currValue = "B" Then  ' a ban/unban, or a love over a ban
                        ' A ban adds the URL to the skip list, and an unban or a love over a ban
                        ' removes it.
                        MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                     If newValue = "B" Then
                                                         PlayManager.SkipAdd(New Url() {file.Url})
                                                     Else
                                                         PlayManager.SkipRemove(New Url() {file.Url})
                                                     End If
                                                 End Sub))
                    End If
                Catch ex As Exception
                    ' Any exception, including one from Last.fm, restores the old value, then
                    ' saves and notifies again. Only the last failing file's message is kept for
                    ' the error shown after the loop.
                    file(TagCode.RatingLoveBan) = currValue
                    FileManager.SaveFile(saveInfo, True)

                    MusicBeeApplication.Invoke(New MethodInvoker(Sub() OnNotifyFilesUpdated(New MediaFile() {file}, TagCode.RatingLoveBan, False)))

                    revertSettings = ex.Message
                End Try
            Next

            ' At most one message is shown after all files are processed, and a failure takes
            ' priority over the virtual-file notice.
            If revertSettings IsNot Nothing OrElse hasVirtualFiles Then
                MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                             If revertSettings IsNot Nothing Then
                                                 ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.Uolf", "Update on last.fm failed: {0}"), revertSettings))
                                             ElseIf hasVirtualFiles Then
                                                 ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.Mdnslavtfa", "MusicBee does not support loving a virtual track from a single file album with embedded cuesheet"))
                                             End If
                                         End Sub))
            End If
        End Sub

#End Region

    End Class
End Class
