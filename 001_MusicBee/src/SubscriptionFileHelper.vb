Imports System.IO

Friend NotInheritable Class SubscriptionFileHelper

    ''' <summary>
    ''' Each item is cast to PlaylistEntry, so every item must be one. Pending downloads are
    ''' cancelled and every entry is marked pending. Only the entries that were playable are
    ''' returned.
    ''' </summary>
    Public Shared Function DetachSubscriptions(ByVal tracks As IEnumerable(Of MediaFile)) As List(Of MediaFile)
        Dim playableTracks As New List(Of MediaFile)
        For Each entry As PlaylistEntry In tracks
            Dim download As DownloadItem = DownloadManager.GetDownloadForTrack(entry)
            If download IsNot Nothing Then
                DownloadManager.CancelDownload(download.Id)
            End If
            If entry.IsPlayable() Then
                playableTracks.Add(entry)
            End If
            entry.MarkPending()
        Next
        Return playableTracks
    End Function

    ''' <summary>
    ''' Without downloaded episodes, a plain yes/no is enough. Otherwise the chosen option index is
    ''' cast to the enum, so the option order must match the enum's numeric values.
    ''' </summary>
    Public Shared Function ConfirmSubscriptionRemoval(ByVal feed As PodcastFeed) As SubscriptionRemovalChoice
        Dim choice As SubscriptionRemovalChoice
        If Not feed.HasAnyDownloaded() Then
            If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, String.Format(Localiser.GetText("Main.msg.Resu{", "Remove subscription '{0}'?"), feed.Title), MessageBoxButtons.YesNo, DialogResult.Yes) <> DialogResult.Yes Then
                choice = SubscriptionRemovalChoice.Cancel
            Else
                choice = SubscriptionRemovalChoice.RemoveOnly
            End If
        Else
            choice = CType(MessageDialog.ShowChoice(String.Format(Localiser.GetText("Main.msg.Resu{", "Remove subscription '{0}'?"), feed.Title), New String() {Localiser.GetText("Main.msg.Resuon", "Remove subscription only"), Localiser.GetText("Main.msg.Rsadae", "Remove subscription and delete all episodes")}, 0), SubscriptionRemovalChoice)
        End If
        Return choice
    End Function

    Public Shared Sub ImportOpml()
        Using openDialog As New OpenFileDialog()
            openDialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
            openDialog.DefaultExt = ".xml"
            openDialog.CheckPathExists = True
            openDialog.Filter = "OPML Files (*.xml)|*.xml|All Files (*.*)|*.*"
            openDialog.FilterIndex = 0
            openDialog.Title = Localiser.GetText("Main.msg.LoOPfi", "Locate OPML file")
            ' The file is read and parsed on the UI thread, so a parse failure is reported before
            ' any background work starts.
            If openDialog.ShowDialog(Program.GetActiveForm()) = DialogResult.OK Then
                Dim opml As OpmlOutline
                Dim fileText As String
                Using reader As New StreamReader(openDialog.FileName)
                    fileText = reader.ReadToEnd()
                End Using
                If Not OpmlOutline.ParseOpml(fileText, True, opml) Then
                    MessageDialog.ShowError("Unable to parse the selected OPML file")
                    Return
                End If
                ' Feeds already subscribed, matched by URL, are skipped. Each feed has its own try
                ' block, so one failing download or parse does not stop the rest. loadedCount
                ' counts only newly saved subscriptions.
                Task.Factory.StartNew(Sub()
                                          Dim index, loadedCount As Integer
                                          Dim feedUrl As FilePath2
                                          Dim entry As FeedEntry
                                          Dim content As String
                                          Dim feed As PodcastFeed = Nothing
                                          Dim requester As New HttpRequester(30000)
                                          loadedCount = 0
                                          For index = 0 To opml.Feeds.Count - 1
                                              entry = opml.Feeds(index)
                                              Try
                                                  BackgroundRunner.ReportStatus(String.Format("Loading {0} of {1}   '{2}'...", index + 1, opml.Feeds.Count, entry.Title))
                                                  feedUrl = entry.Url
                                                  If SubscriptionManager.FindByUrl(feedUrl) Is Nothing Then
                                                      content = requester.GetString2(feedUrl)
                                                      ' feed is reused across iterations and is filled by
                                                      ' TryParseFeed only when parsing succeeds.
                                                      If Not String.IsNullOrEmpty(content) AndAlso PodcastFeed.TryParseFeed(content, feed) Then
                                                          feed.FeedUrl = feedUrl
                                                          feed.ResolveCoverImage()
                                                          SubscriptionManager.SaveSubscription(feed, False)
                                                          loadedCount += 1
                                                      End If
                                                  End If
                                              Catch ex As Exception
                                              End Try
                                          Next
                                          BackgroundRunner.ReportStatus(CStr(loadedCount) & " subscriptions loaded")
                                          StatusReporter.SetStatus(Nothing)
                                      End Sub)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes a snapshot of the current subscriptions, so subscriptions added during the save are
    ''' not included.
    ''' </summary>
    Public Shared Sub ExportOpml()
        Using saveDialog As New SaveFileDialog()
            saveDialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
            saveDialog.DefaultExt = ".xml"
            saveDialog.Filter = "OPML Files (*.xml)|*.xml"
            saveDialog.FilterIndex = 0
            If saveDialog.ShowDialog(Program.GetActiveForm()) = DialogResult.OK Then
                OpmlOutline.SaveOpml(SubscriptionManager.GetSubscriptionsSnapshot(), CType(saveDialog.FileName, FilePath2))
            End If
        End Using
    End Sub
End Class
