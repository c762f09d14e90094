' Manages podcast subscriptions. It detaches episodes from their downloads, asks how a
' subscription should be removed, and imports and exports the subscription list as OPML. An OPML
' import reads and parses the file on the calling thread, then subscribes to each feed in a
' background task that reports progress in the status bar. A feed that fails is skipped and does
' not stop the rest.
Imports System.IO

Friend NotInheritable Class SubscriptionFileHelper

    ''' <summary>
    ''' Each item is cast to PodcastEpisode, so every item must be one. Pending downloads are
    ''' cancelled and every entry is marked pending. Only the entries that were playable are
    ''' returned.
    ''' </summary>
    Public Shared Function DetachSubscriptions(ByVal tracks As IEnumerable(Of MediaFile)) As List(Of MediaFile)
        Dim playableTracks As New List(Of MediaFile)
        For Each entry As PodcastEpisode In tracks
            Dim download As DownloadJob = DownloadManager.GetJobFromFile(entry)
            If download IsNot Nothing Then
                ' A queued download for the episode is removed by its job id before the episode is
                ' reset.
                DownloadManager.RemoveQueuedJob(download.JobId)
            End If
            ' The URL is checked before Reset, so the returned list reflects each entry as it was
            ' before the reset.
            If entry.Url.IsUrlRooted Then
                playableTracks.Add(entry)
            End If
            entry.Reset()
        Next
        Return playableTracks
    End Function

    ''' <summary>
    ''' A feed without downloaded episodes gets a Yes/No prompt that defaults to Yes: Yes gives
    ''' RemoveOnly, and anything else gives Cancel. A feed with downloads gets a two-option prompt
    ''' that defaults to option 0, and the returned index is cast straight to the enum.
    ''' </summary>
    Public Shared Function ConfirmSubscriptionRemoval(ByVal feed As Subscription) As SubscriptionRemovalChoice
        Dim choice As SubscriptionRemovalChoice
        If Not feed.AnyDownloadedEpisodes Then
            If Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Main.msg.Resu{", "Remove subscription '{0}'?"), feed.Name), MessageBoxButtons.YesNo, DialogResult.Yes) <> DialogResult.Yes Then
                choice = SubscriptionRemovalChoice.Cancel
            Else
                choice = SubscriptionRemovalChoice.RemoveOnly
            End If
        Else
            choice = CType(Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Main.msg.Resu{", "Remove subscription '{0}'?"), feed.Name), New String() {Localisation.GetTranslation("Main.msg.Resuon", "Remove subscription only"), Localisation.GetTranslation("Main.msg.Rsadae", "Remove subscription and delete all episodes")}, 0), SubscriptionRemovalChoice)
        End If
        Return choice
    End Function

    Public Shared Sub ImportOpml()
        Using openDialog As New OpenFileDialog()
            openDialog.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
            openDialog.DefaultExt = ".xml"
            openDialog.CheckPathExists = True
            openDialog.Filter = "OPML Files (*.xml)|*.xml|All Files (*.*)|*.*"
            openDialog.FilterIndex = 0
            openDialog.Title = Localisation.GetTranslation("Main.msg.LoOPfi", "Locate OPML file")
            If openDialog.ShowDialog(MusicBeeApplication.ActiveWindow) = DialogResult.OK Then
                Dim opml As OpmlOutline
                Dim fileText As String
                Using reader As New StreamReader(openDialog.FileName)
                    fileText = reader.ReadToEnd()
                End Using
                ' The parsed outline comes back through opml; on failure the user sees an error
                ' and nothing is subscribed.
                If Not OpmlOutline.ParseOpml(fileText, True, opml) Then
                    Controls.ConfirmationDialog.ShowError("Unable to parse the selected OPML file")
                    Return
                End If
                ' Subscribing runs off the UI thread, for example showing "Loading 3 of 10
                ' 'name'..." for the third of ten feeds. loadedCount counts only the feeds that
                ' Subscribe reports as new, and an exception from one feed is ignored so the loop
                ' goes on.
                Task.Factory.StartNew(Sub()
                                          Dim index, loadedCount As Integer
                                          Dim feedUrl As Url
                                          Dim entry As KeyValuePair(Of String, Url)
                                          loadedCount = 0
                                          For index = 0 To opml.Feeds.Count - 1
                                              entry = opml.Feeds(index)
                                              Try
                                                  TaskManager.SetStatusMessage(String.Format("Loading {0} of {1}   '{2}'...", index + 1, opml.Feeds.Count, entry.Key))
                                                  feedUrl = entry.Value
                                                  ' Subscribe skips a feed already subscribed, then reads, parses
                                                  ' and saves the feed with its cover picture.
                                                  If SubscriptionManager.Subscribe(feedUrl) Then
                                                      loadedCount += 1
                                                  End If
                                              Catch ex As Exception
                                              End Try
                                          Next
                                          TaskManager.SetStatusMessage(CStr(loadedCount) & " subscriptions loaded")
                                          ' Clears the activity text once every feed has been
                                          ' tried.
                                          MusicBeeMain.SetStatusActivityText(Nothing)
                                      End Sub)
            End If
        End Using
    End Sub

    Public Shared Sub ExportOpml()
        Using saveDialog As New SaveFileDialog()
            saveDialog.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
            saveDialog.DefaultExt = ".xml"
            saveDialog.Filter = "OPML Files (*.xml)|*.xml"
            saveDialog.FilterIndex = 0
            If saveDialog.ShowDialog(MusicBeeApplication.ActiveWindow) = DialogResult.OK Then
                ' Every current subscription is written to the chosen file.
                OpmlOutline.SaveOpml(SubscriptionManager.GetSubscriptions(), New Url(saveDialog.FileName))
            End If
        End Using
    End Sub
End Class

''' <summary>
''' The answer to ConfirmSubscriptionRemoval: the chosen option's index (0 or 1), or -1 when the
''' prompt is not confirmed.
''' </summary>
Friend Enum SubscriptionRemovalChoice
    Cancel = -1
    RemoveOnly = 0
    RemoveAndDeleteEpisodes = 1
End Enum
