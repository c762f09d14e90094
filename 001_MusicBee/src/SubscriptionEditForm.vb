' Creates or edits a podcast subscription. LoadSubscription fills the controls from an existing
' feed, or from defaults for a new one, and starts a background analysis thread. That thread
' fetches and parses the feed into analysedSubscription, downloads cover art into coverArt, and
' updates the UI through Program.InvokeOnUi. Leaving the link or lookup boxes runs the analysis
' again, aborting any thread still running. OK stays disabled until the analysis has found
' episodes. Saving then copies the control values onto the subscription, keeps the stored group
' list current, caches cover art, saves the episodes and the feed, and raises SubscriptionSaved.
Imports System.Drawing.Imaging
Imports System.Threading
Imports MusicBee.Media

Partial Friend NotInheritable Class SubscriptionEditForm

#Region "Private Fields"

    ''' <summary>
    ''' Nothing means the form is creating a new subscription; several handlers branch on this.
    ''' </summary>
    Private subscriptionToUpdate As PodcastFeed

    ''' <summary>
    ''' The analysis thread fills this feed. It becomes the saved subscription for a new feed, or
    ''' supplies episodes and fetch data to an existing one.
    ''' </summary>
    Private analysedSubscription As PodcastFeed

    ''' <summary>
    ''' Only the most recent analysis thread is kept, so DoAnalysis can abort it before starting
    ''' another.
    ''' </summary>
    Private runningAnalysis As Thread

    ''' <summary>
    ''' Written on the analysis thread and read at save time; Nothing means no usable image was
    ''' found.
    ''' </summary>
    Private coverArt As ByteBuffer

    Public Event SubscriptionSaved As SubscriptionSavedHandler

    Public Delegate Sub SubscriptionSavedHandler(ByVal feed As PodcastFeed)

    Private Delegate Sub ErrorMessageHandler(ByVal message As String)

#End Region

#Region "Public Methods"

    Public Sub New()
        Me.subscriptionToUpdate = Nothing
        Me.analysedSubscription = New PodcastFeed()
        Me.InitializeComponent()

        Localiser.ApplyTranslations("Sub", Me.Controls)

        Me.ResizeAndTheme()
        Me.analyzingLabel.Font = Fonts.BoldFont
        Dim strArray As String() = New String() {Localiser.GetText("Sub.msg.Dtmro", "Download the most recent one"), Localiser.GetText("Sub.msg.Donodo", "Do not download"), Localiser.GetText("Sub.msg.Dane", "Download all new episodes")}
        Me.downloadPolicyChoice.slu(strArray)
        Dim strArray1 As String() = New String() {Localiser.GetText("Sub.msg.Alep", "All episodes"), Localiser.GetText("Sub.msg.Alunep", "All unplayed episodes"), Localiser.GetText("Sub.msg.Moreep", "Most recent episode"), Localiser.GetText("Sub.msg.La2ep", "Last 2 episodes"), Localiser.GetText("Sub.msg.La3ep", "Last 3 episodes"), Localiser.GetText("Sub.msg.La4ep", "Last 4 episodes"), Localiser.GetText("Sub.msg.La5ep", "Last 5 episodes"), Localiser.GetText("Sub.msg.La10ep", "Last 10 episodes")}
        Me.episodesChoice.slu(strArray1)
        Me.downloadFolder.akaf(New EventHandler(AddressOf Me.downloadFolder_ButtonClick))
        Me.groupHelp.TooltipText = Localiser.GetText("Sub.msg.Stgtsbt", "Specifies the group the subscription belongs to. The Podcast panel can be set to only show subscriptions belonging to a grouping.")
        ' Known group names are stored in one string split on the NUL character, with empty
        ' entries dropped. The save method rebuilds this string when a subscription's group
        ' changes.
        Dim strArrays As String() = SettingsHub.SubscriptionsPanelSettings.FoldersState.Split(New Char(0) {}, StringSplitOptions.RemoveEmptyEntries)
        Me.groupChoice.slt("")
        Me.groupChoice.slu(strArrays)
        ' Places the lookup key label to the left of its box: the box's left edge, minus the label
        ' width, minus a 3-unit gap.
        Me.lookupKeyText.LeftEdge = CType(Me.lookupKeyBox, ScrollHost).LeftEdge - Me.lookupKeyText.ItemWidth - 3
        Me.linkErrorProvider.SetIconAlignment(Me.linkLabel, ErrorIconAlignment.MiddleLeft)
        FormBase.amof(New TooltipControl() {Me.downloadText, Me.limitText}, New TooltipControl() {Me.downloadPolicyChoice, Me.episodesChoice})
        Me.okButton.ApplyButtonType(ArrangeMode.Ok)
        Me.cancelButton.ApplyButtonType(ArrangeMode.Cancel)
        Me.HookChangeHandlers()
        Me.linkLabel.ajyk(New TextBoxControl.CellEditHandler(AddressOf Me.linkLabel_TextChanged))
        Me.linkLabel.ajym(New TextBoxControl.clc(AddressOf Me.linkLabel_Leave))
        Me.lookupNameBox.ajym(New TextBoxControl.clc(AddressOf Me.lookup_Leave))
        Me.lookupKeyBox.ajym(New TextBoxControl.clc(AddressOf Me.lookup_Leave))
        Me.customDownloadFolder.AddCheckedChanged(New EventHandler(AddressOf Me.customDownloadFolder_CheckedChanged))
        AddHandler Me.autoDownload.Click, New EventHandler(AddressOf Me.autoDownload_Click)
        AddHandler Me.okButton.Click, New EventHandler(AddressOf Me.okButton_Click)
        AddHandler Me.cancelButton.Click, New EventHandler(AddressOf Me.cancelButton_Click)
    End Sub

    ''' <summary>
    ''' Focus goes to the link box for a new subscription and to the title for an existing one. The
    ''' parent must be a FormBase, whose Enter and Escape keys are wired to OK and Cancel here.
    ''' </summary>
    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        If (Me.subscriptionToUpdate Is Nothing) Then
            Me.linkLabel.FocusControl()
        Else
            Me.titleLabel.FocusControl()
        End If
        Dim parentForm As FormBase = CType(Me.Parent, FormBase)
        parentForm.AcceptButton = CType(Me.okButton, IButtonControl)
        parentForm.CancelButton = CType(Me.cancelButton, IButtonControl)
    End Sub

    Public Sub LoadSubscription(ByVal feed As PodcastFeed)
        If (feed Is Nothing OrElse feed.FeedUrl.IsEmpty()) Then
            Me.subscriptionToUpdate = Nothing
            Me.linkLabel.Text = "http://"
            Me.linkLabel.aokp = False
            Me.titleLabel.Text = ""
            Me.websiteUrl.Text = "http://"
            Me.artistLabel.Text = ""
            Me.customArtistIsChecked.Checked = False
            Me.descriptionBox.Text = ""
            Me.groupChoice.Text = SettingsHub.SubscriptionsPanelSettings.SubscriptionsFilter
            Me.customDownloadFolder.Checked = False
            Me.downloadFolder.Text = ""
            Me.autoDownload.Checked = False
            Me.lookupNameBox.Text = ""
            Me.lookupKeyBox.Text = ""
            Me.archiveCheck.Checked = False
            Me.downloadPolicyChoice.aoie = CInt(AppState.ServiceHub.LibraryService.hvv)
            Me.episodesChoice.aoie = CInt(AppState.ServiceHub.LibraryService.hvw)
        Else
            Me.subscriptionToUpdate = feed
            ' The existing episodes are shared with analysedSubscription, so the analysis thread
            ' takes its image-only branch. OK becomes usable straight away when episodes exist.
            Me.analysedSubscription.Episodes = feed.Episodes
            If (feed.Episodes.Count = 0) Then
                Me.analyzingLabel.SetEnabled(True)
                Me.okButton.EnabledFlag = False
            End If
            Me.linkLabel.aoki = False
            Me.linkLabel.Text = CStr(feed.FeedUrl)
            Me.linkLabel.aokp = True
            Me.titleLabel.Text = feed.Title
            Me.artistLabel.Text = feed.Author
            Me.customArtistIsChecked.Checked = feed.OverrideArtist
            Me.websiteUrl.Text = CStr(feed.WebsiteUrl)
            Me.descriptionBox.Text = feed.Description
            Me.groupChoice.Text = feed.Category
            Me.lookupNameBox.Text = feed.LookupName
            Me.lookupKeyBox.Text = feed.LookupKey
            Me.customDownloadFolder.Checked = Not feed.FeedKind.IsEmpty()
            ' Which folder is shown depends on LibraryService.hvz(). When it is False, the folder
            ' comes from SubscriptionManager. When it is True, the folder is derived from the
            ' first episode's path, or left blank when there are no episodes.
            If (Not AppState.ServiceHub.LibraryService.hvz()) Then
                Me.downloadFolder.Text = CStr(SubscriptionManager.GetEpisodeFolder(feed))
            ElseIf (feed.Episodes.Count = 0) Then
                Me.downloadFolder.Text = ""
            Else
                Me.downloadFolder.Text = CStr(AppState.ServiceHub.LibraryService.hwc(feed).abxe(CType(feed.Episodes(0), MediaFile), CStr(Nothing)).GetDirectory())
            End If
            ' The autoDownload box mirrors IsPaused, and the three download-option controls are
            ' enabled to match, as autoDownload_Click does.
            Me.autoDownload.Checked = feed.IsPaused
            Me.archiveCheck.Checked = feed.IsArchived
            Me.episodesChoice.aoie = CInt(feed.aawe)
            Me.downloadPolicyChoice.aoie = CInt(feed.DownloadPolicy)
            If (feed.IsPaused) Then
                Me.archiveCheck.EnabledFlag = True
                Me.downloadPolicyChoice.EnabledFlag = True
                Me.episodesChoice.EnabledFlag = True
            End If
            Me.runningAnalysis = New Thread(New ParameterizedThreadStart(AddressOf Me.subscriptionEditAnalysisThread)) With
                {
                    .IsBackground = True
                }
            ' The thread reads this array by position: 0 is the feed URL, 1 the lookup name, and 2
            ' the lookup key.
            Me.runningAnalysis.Start(New String() {CStr(feed.FeedUrl), feed.LookupName, feed.LookupKey})
        End If
        Me.okButton_CheckEnabled()
    End Sub

    Private Sub subscriptionEditAnalysisThread(ByVal o As Object)
        Dim requester As HttpRequester
        Dim subDetails As String() = CType(o, String())
        Dim message As Boolean
        Dim str As String
        Dim analysisException As Exception
        Dim realWeblink As New FilePath2(subDetails(0))
        Try
            requester = New HttpRequester() With
                {
                    .allz = subDetails(1),
                    .alma = subDetails(2)
                }
            ' The message flag records whether this run produced an outcome. If it is still False
            ' at the end, the generic "unable to verify" error is shown.
            message = False
            Me.coverArt = Nothing
            ' Episodes already present means an existing feed loaded without re-analysis. Only a
            ' missing image URL triggers a fetch, and any failure there is swallowed silently.
            If (Me.analysedSubscription.Episodes.Count > 0) Then
                If (Me.analysedSubscription.ImageUrl.IsEmpty()) Then
                    message = True
                    requester.allw = CType(10000, Duration)
                    Try
                        Dim str1 As String = requester.GetString2(realWeblink)
                        Dim parsedFeed As New PodcastFeed()
                        If (PodcastFeed.TryParseFeed(str1, parsedFeed)) Then Me.analysedSubscription.ImageUrl = parsedFeed.ImageUrl
                    Catch exception1 As Exception
                    End Try
                End If
                Me.SetCoverArt()
            Else
                ' A first analysis fetches the whole feed. A failed download becomes Nothing, so
                ' it falls through to the generic error below.
                requester.allw = CType(30000, Duration)
                Try
                    str = requester.GetString2(realWeblink)
                Catch exception2 As Exception
                    str = Nothing
                End Try
                If (Not String.IsNullOrEmpty(str) AndAlso PodcastFeed.TryParseFeed(str, Me.analysedSubscription)) Then
                    ' A feed that parses but has no episodes is reported as an HTML page, and the
                    ' method returns before the generic error can also be shown.
                    If (Me.analysedSubscription.Episodes.Count = 0) Then
                        Program.InvokeOnUi(New ErrorMessageHandler(AddressOf Me.AnalysisError), New Object() {Localiser.GetText("Sub.msg.TsUcltHp", "The subscription URL links to an HTML page. MusicBee only supports subscriptions from RSS feeds.")})
                        Return
                    End If
                    Me.SetCoverArt()
                    message = True
                    Program.InvokeOnUi(New MethodInvoker(Sub()
                                                             Me.AnalysisError("")
                                                             If (Me.titleLabel.Text.Length = 0) Then Me.titleLabel.Text = Me.analysedSubscription.Title
                                                             If (Me.websiteUrl.Text.Length = 0 OrElse String.Compare(Me.websiteUrl.Text, "http://", StringComparison.OrdinalIgnoreCase) = 0) Then Me.websiteUrl.Text = CStr(Me.analysedSubscription.WebsiteUrl)
                                                             If (Me.artistLabel.Text.Length = 0) Then Me.artistLabel.Text = Me.analysedSubscription.Author
                                                             If (Me.descriptionBox.Text.Length = 0) Then Me.descriptionBox.Text = Me.analysedSubscription.Description
                                                             If (Me.groupChoice.Text.Length = 0) Then Me.groupChoice.Text = Me.analysedSubscription.Category
                                                             Me.analyzingLabel.SetEnabled(False)
                                                             Me.okButton.Cursor = Cursors.Default
                                                             Me.okButton_CheckEnabled()
                                                         End Sub))
                End If
            End If
            If Not message Then
                Program.InvokeOnUi(New ErrorMessageHandler(AddressOf Me.AnalysisError), New Object() {Localiser.GetText("Sub.msg.Utvtvotu", "Unable to verify the validity of this URL")})
            End If
        Catch threadAbortException As ThreadAbortException
        Catch exception3 As Exception
            analysisException = exception3
            ErrorLog.WriteExceptionToLog(analysisException)
            Program.InvokeOnUi(New ErrorMessageHandler(AddressOf Me.AnalysisError), New Object() {Localiser.GetText("Sub.msg.Utvtvotu", "Unable to verify the validity of this URL") & " - " & analysisException.Message})
        End Try
    End Sub

    Private Sub SetCoverArt()
        ' Art is fetched only for URL image paths whose reported content type starts with "image".
        ' Any exception leaves coverArt as Nothing.
        If (Me.analysedSubscription.ImageUrl.GetPathKind() = FileKind2.Url) Then
            Try
                If (HttpRequester.GetContentType(Me.analysedSubscription.ImageUrl, CType(10000, Duration)).StartsWith("image", StringComparison.OrdinalIgnoreCase)) Then
                    Me.coverArt = DownloadManager.FetchData(Me.analysedSubscription.ImageUrl)
                Else
                    Me.coverArt = Nothing
                End If
            Catch ex As Exception
                Me.coverArt = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' An empty errorText clears the error icon, which is how a successful analysis removes an
    ''' earlier error.
    ''' </summary>
    Private Sub AnalysisError(ByVal errorText As String)
        Me.analyzingLabel.SetEnabled(False)
        Me.okButton.Cursor = Cursors.Default
        Me.linkErrorProvider.SetError(Me.linkLabel, errorText)
    End Sub

    Private Sub linkLabel_TextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Me.okButton_CheckEnabled()
        Me.linkErrorProvider.SetError(Me.linkLabel, "")
    End Sub

    Private Sub linkLabel_Leave(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' Removes a trailing "?format=pcast", which is 13 characters long. For example,
        ' "x/feed?format=pcast" becomes "x/feed" before analysis.
        If (Me.linkLabel.Text.EndsWith("?format=pcast", StringComparison.OrdinalIgnoreCase)) Then
            Me.linkLabel.Text = Me.linkLabel.Text.Substring(0, Me.linkLabel.Text.Length - 13)
        End If
        ' Leaving the link box re-analyses only while creating a subscription, and only when the
        ' URL is not empty and not the placeholder.
        If (Me.subscriptionToUpdate Is Nothing AndAlso Me.linkLabel.Text.Length > 0 AndAlso Me.linkLabel.Text <> "http://") Then
            Me.okButton.EnabledFlag = False
            Me.analyzingLabel.SetEnabled(True)
            Me.DoAnalysis()
        End If
    End Sub

    Private Sub lookup_Leave(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' Both lookup fields must be filled and changed; this re-analyses existing subscriptions
        ' too.
        If (Me.lookupNameBox.Text.Length > 0 AndAlso Me.lookupKeyBox.Text.Length > 0 AndAlso e.IsChanged()) Then
            Me.DoAnalysis()
        End If
    End Sub

    Private Sub DoAnalysis()
        If (Me.runningAnalysis IsNot Nothing AndAlso Me.runningAnalysis.IsAlive) Then
            Me.runningAnalysis.Abort()
        End If
        ' Clearing the episodes keeps OK disabled and makes the thread take its full-fetch branch
        ' instead of the image-only one.
        Me.analysedSubscription.Episodes.Clear()
        Me.runningAnalysis = New Thread(New ParameterizedThreadStart(AddressOf Me.subscriptionEditAnalysisThread)) With
            {
                .IsBackground = True
            }
        ' The URL is passed through FilePath2 before the thread receives it, so the thread gets
        ' the same string form as the saved FeedUrl.
        Me.runningAnalysis.Start(New String() {CStr(New FilePath2(Me.linkLabel.Text)), Me.lookupNameBox.Text, Me.lookupKeyBox.Text})
    End Sub

    Private Sub customDownloadFolder_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Me.downloadFolder.EnabledFlag = Me.customDownloadFolder.Checked
        Me.downloadFolder.ajxr.EnabledFlag = Me.customDownloadFolder.Checked
    End Sub

    Private Sub downloadFolder_ButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim folderBrowser As SpecialFolderBrowser = New SpecialFolderBrowser()
        Try
            If (Me.downloadFolder.Text.Length = 0) Then
                ' An empty box starts the browser in a "Podcasts" folder built by FolderPath.acpw
                ' from AppState.hrf.
                folderBrowser.SelectedFolder = FolderPath.acpw(AppState.hrf, "Podcasts")
            Else
                folderBrowser.SelectedFolder = CType(Me.downloadFolder.Text, FolderPath)
            End If
            folderBrowser.Description = Localiser.GetText("Sub.msg.Stffpdftso", "Select the folder for podcast downloads for this subscription only:")
            If (folderBrowser.ShowDialog(Me) = DialogResult.OK) Then
                Me.downloadFolder.Text = CStr(folderBrowser.SelectedFolder)
                Me.downloadFolder.FocusControl()
            End If
        Finally
            CType(folderBrowser, IDisposable).Dispose()
        End Try
    End Sub

    Private Sub autoDownload_Click(ByVal sender As Object, ByVal e As EventArgs)
        If (Me.autoDownload.Checked) Then
            Me.archiveCheck.EnabledFlag = True
            Me.downloadPolicyChoice.EnabledFlag = True
            Me.episodesChoice.EnabledFlag = True
        Else
            Me.archiveCheck.EnabledFlag = False
            Me.downloadPolicyChoice.EnabledFlag = False
            Me.episodesChoice.EnabledFlag = False
        End If
    End Sub

    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim subscription As PodcastFeed
        Dim groups As String
        Dim text As String
        Dim hashSets As HashSet(Of String)
        Dim playlistFile As FilePath2
        Dim device As FolderPath
        Me.artistLabel.ajyy()
        ' An override artist needs an artist name, so an empty artist box unchecks the override.
        If (Me.artistLabel.Text.Length = 0) Then
            Me.customArtistIsChecked.Checked = False
        End If
        If (Me.subscriptionToUpdate Is Nothing) Then
            ' device holds the previous download folder. It stays empty for new subscriptions, so
            ' the folder-change step below skips them.
            device = FolderPath.Empty
            subscription = Me.analysedSubscription
            For Each item As PlaylistEntry In subscription.Episodes
                item.IsLoaded = True
                If (Not Me.customArtistIsChecked.Checked) Then Continue For
                item.SetTagValue(TagCode.Artist, Me.artistLabel.Text)
            Next
        Else
            ' The previous folder is the custom folder or, failing that, the library default hvs.
            ' The edited feed takes the fetch data and episodes from the latest analysis.
            device = If(Me.subscriptionToUpdate.FeedKind.IsEmpty(), AppState.ServiceHub.LibraryService.hvs, Me.subscriptionToUpdate.FeedKind)
            subscription = Me.subscriptionToUpdate
            subscription.FetchTime = Me.analysedSubscription.FetchTime
            subscription.LatestPubDate = Me.analysedSubscription.LatestPubDate
            subscription.Episodes = Me.analysedSubscription.Episodes
            For Each item As PlaylistEntry In subscription.Episodes
                item.TrackNumber = subscription.InstanceId
                If (Not Me.customArtistIsChecked.Checked) Then Continue For
                item.SetTagValue(TagCode.Artist, Me.artistLabel.Text)
            Next
        End If
        subscription.FeedUrl = CType(Me.linkLabel.Text, FilePath2)
        subscription.Title = Me.titleLabel.Text
        subscription.Author = Me.artistLabel.Text
        subscription.OverrideArtist = Me.customArtistIsChecked.Checked
        subscription.WebsiteUrl = If(Me.websiteUrl.Text.Length = 0 OrElse String.Compare(Me.websiteUrl.Text, "http://", StringComparison.OrdinalIgnoreCase) = 0, FilePath2.Empty, New FilePath2(Me.websiteUrl.Text))
        subscription.Description = Me.descriptionBox.Text
        groups = subscription.Category
        text = Me.groupChoice.Text.Trim()
        ' The group list changes only when the ordinal text differs. The set ignores case, so
        ' renaming "news" to "News" turns {"news"} into {} and then {"News"}.
        If (String.Compare(groups, text, StringComparison.Ordinal) <> 0) Then
            hashSets = New HashSet(Of String)(SettingsHub.SubscriptionsPanelSettings.FoldersState.Split(New Char(0) {}, StringSplitOptions.RemoveEmptyEntries), StringComparer.OrdinalIgnoreCase)
            If (groups IsNot Nothing AndAlso groups.Length > 0) Then
                Dim flag As Boolean = False
                ' The old group is kept if another subscription, identified by a different
                ' FeedUrl, still uses it.
                For Each current As PodcastFeed In SubscriptionManager.GetSubscriptionsSnapshot()
                    If (String.Compare(current.Category, groups, StringComparison.OrdinalIgnoreCase) <> 0 OrElse current.FeedUrl = subscription.FeedUrl) Then Continue For
                    flag = True
                    Exit For
                Next
                If (Not flag) Then hashSets.Remove(groups)
            End If
            If (text.Length > 0) Then hashSets.Add(text)
            subscription.Category = text
            SettingsHub.SubscriptionsPanelSettings.FoldersState = TextUtilities.JoinSorted(hashSets)
        End If
        ' An empty lookup name clears both the lookup name and the lookup key.
        subscription.LookupName = If(String.IsNullOrEmpty(Me.lookupNameBox.Text), Nothing, Me.lookupNameBox.Text)
        subscription.LookupKey = If(String.IsNullOrEmpty(Me.lookupNameBox.Text), Nothing, Me.lookupKeyBox.Text)
        subscription.IsPaused = Me.autoDownload.Checked
        ' Unchecked clears archiving and resets both options to the library defaults, whatever the
        ' disabled controls show.
        If (Not subscription.IsPaused) Then
            subscription.IsArchived = False
            subscription.aawe = AppState.ServiceHub.LibraryService.hvw
            subscription.DownloadPolicy = AppState.ServiceHub.LibraryService.hvv
        Else
            subscription.IsArchived = Me.archiveCheck.Checked
            subscription.aawe = CType(Me.episodesChoice.aoie, EpisodeScope)
            subscription.DownloadPolicy = CType(Me.downloadPolicyChoice.aoie, DownloadPolicy)
        End If
        If (Not Me.customDownloadFolder.Checked OrElse Me.downloadFolder.Text.Length = 0) Then
            subscription.FeedKind = FolderPath.Empty
        Else
            subscription.FeedKind = New FolderPath(Me.downloadFolder.Text)
        End If
        ' Runs only when an existing subscription's effective folder changes. If
        ' PlaybackService.ajif reports true for any episode, PlaybackService.ajli is called once.
        ' The subscription is then removed before being saved again below.
        Dim folder As FolderPath = If(subscription.FeedKind.IsEmpty(), AppState.ServiceHub.LibraryService.hvs, subscription.FeedKind)
        If (Not device.IsEmpty() AndAlso folder <> device) Then
            For Each item As PlaylistEntry In subscription.Episodes
                If (Not PlaybackService.ajif(CType(item, MediaFile))) Then Continue For
                PlaybackService.ajli()
                Exit For
            Next
            SubscriptionManager.RemoveSubscription(subscription)
        End If
        ' The art is re-encoded as a JPEG named after the sanitised title in the subscriptions
        ' cache folder. A different rooted image file that ypv accepts is passed to yqe. Any
        ' failure leaves ImageUrl unchanged.
        If (Me.coverArt.HasData()) Then
            Try
                playlistFile = TempFiles.ResolveFile(CacheFolders.GetSubscriptionsFolder(), TempFiles.SanitizeFileName(subscription.Title) & ".jpg")
                ImageLoader.ezv(ImageLoader.ezu(Me.coverArt, ImageFormat.Jpeg, System.Drawing.Size.Empty), playlistFile)
                If (subscription.ImageUrl.IsRooted() AndAlso playlistFile <> subscription.ImageUrl AndAlso FileServices.FileServices.FileService.ypv(subscription.ImageUrl)) Then FileServices.FileServices.FileService.yqe(subscription.ImageUrl, True)
                subscription.ImageUrl = playlistFile
            Catch ex As Exception
            End Try
        End If
        subscription.DisposeCoverImage()
        ' Every episode gets the feed's image as linked artwork, or has its artwork reset through
        ' alxy when there is no image.
        For Each item As PlaylistEntry In subscription.Episodes
            If (subscription.ImageUrl.IsEmpty()) Then
                item.Artwork.alxy()
            Else
                item.Artwork.alyb(New ArtworkLink(PictureType.Other, CStr(Nothing), ArtworkSource2.Link, subscription.ImageUrl))
            End If
        Next
        For Each item As PlaylistEntry In subscription.Episodes
            TrackLibrary.SaveMetadata(item)
        Next
        ' The second argument is the opposite of IsArchived.
        SubscriptionManager.SaveSubscription(subscription, Not subscription.IsArchived)
        Me.SetDirty(False)
        RaiseEvent SubscriptionSaved(subscription)
        Return True
    End Function

    Private Sub okButton_CheckEnabled()
        ' OK needs a non-placeholder link, at least one analysed episode, and AppEnvironment.adis
        ' being False.
        Me.okButton.EnabledFlag = Me.linkLabel.Text.Length > 0 AndAlso String.Compare(Me.linkLabel.Text, "http://", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso Me.analysedSubscription.Episodes.Count > 0 AndAlso Not AppEnvironment.adis
    End Sub

    Private Sub okButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.__n65d06add8a1d88026296d23c()
        ' The dialog closes with OK even if saving returns False.
        Me.RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub cancelButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.RaiseDialogResult(DialogResult.Cancel)
    End Sub

#End Region

End Class
