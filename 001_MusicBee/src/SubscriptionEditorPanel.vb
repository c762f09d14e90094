' Provides a panel for creating a podcast subscription or editing an existing one. Load fills the
' fields from a subscription or from library defaults, then a worker thread running ProcessUrl
' fetches the feed to confirm the URL, fill blank fields and download artwork. The worker writes
' workingSubscription and imageData, Save later reads them on the UI thread, and every control
' update from the worker goes through MusicBeeApplication.Invoke. The action button stays disabled
' until workingSubscription holds episodes. Save copies the fields into the new or original
' subscription, moves its folder if that changed, caches the artwork and persists the result,
' which the click handler hands back when closing the panel.
Imports System.Drawing.Imaging
Imports System.Threading
Imports MusicBee.Controls
Imports MusicBee.Media

Friend NotInheritable Class SubscriptionEditorPanel
   Inherits DesignerPanel

#Region "Public interface"
   Public Sub New()
      MyBase.New()

      ' Handlers are attached only after this setup, so values set during construction never
      ' trigger validation or button checks.
      Me.SuspendLayout()
      Me.InitializeComponent()

      Localisation.SetTranslatedValues("Sub", Me.Controls)
      Me.ScaleToFont()

      loadingLabel.Font = Fonts.Bold

      ' Item order must match the SubscriptionDownloadPolicy values, because Load and Save convert
      ' between SelectedIndex and the enum with plain CInt and CType casts.
      newEpisodesRule.AddItems(New String() { _
         Localisation.GetTranslation("Sub.msg.Dtmro", "Download the most recent one"), _
         Localisation.GetTranslation("Sub.msg.Donodo", "Do not download"), _
         Localisation.GetTranslation("Sub.msg.Dane", "Download all new episodes")})
      ' Same index-to-enum rule as above, for SubscriptionKeepOption: for example, index 3, "Last
      ' 2 episodes", is read back as enum value 3.
      keepEpisodesRule.AddItems(New String() { _
         Localisation.GetTranslation("Sub.msg.Alep", "All episodes"), _
         Localisation.GetTranslation("Sub.msg.Alunep", "All unplayed episodes"), _
         Localisation.GetTranslation("Sub.msg.Moreep", "Most recent episode"), _
         Localisation.GetTranslation("Sub.msg.La2ep", "Last 2 episodes"), _
         Localisation.GetTranslation("Sub.msg.La3ep", "Last 3 episodes"), _
         Localisation.GetTranslation("Sub.msg.La4ep", "Last 4 episodes"), _
         Localisation.GetTranslation("Sub.msg.La5ep", "Last 5 episodes"), _
         Localisation.GetTranslation("Sub.msg.La10ep", "Last 10 episodes")})
      saveToFolder.EnableSelectorButton(New EventHandler(AddressOf saveToFolderSelector_Click))
      folderGroupingLabel.ToolTipText = Localisation.GetTranslation("Sub.msg.Stgtsbt", "Specifies the group the subscription belongs to. The Podcast panel can be set to only show subscriptions belonging to a grouping.")
      folderGrouping.AddItems(SubscriptionManager.GetGroupings())

      ' Places the label's right edge 3 pixels left of the password box, using widths as they
      ' stand after scaling and translation.
      passwordLabel.Left = password.Left - passwordLabel.Width - 3

      errorProvider.SetIconAlignment(subscriptionUrl, ErrorIconAlignment.MiddleLeft)
      MusicBee.Controls.Form.FitToPrompts( _
         New Win32Control() {newEpisodesLabel, keepEpisodesLabel}, _
         New Win32Control() {newEpisodesRule, keepEpisodesRule})

      Me.ResumeLayout()
      AddHandler subscriptionUrl.TextChanged, AddressOf subscriptionUrl_TextChanged
      AddHandler subscriptionUrl.Leave, AddressOf subscriptionUrl_Leave
      ' Both credential boxes share one handler, which starts a revalidation only once both are
      ' filled.
      AddHandler username.Leave, AddressOf password_Leave
      AddHandler password.Leave, AddressOf password_Leave
      AddHandler overrideSaveToFolder.CheckedChanged, AddressOf overrideSaveToFolder_CheckedChanged
      AddHandler customiseRulesCheck.Click, AddressOf customiseRulesCheck_Click
      AddHandler actionButton.Click, AddressOf actionButton_Click
      AddHandler closeButton.Click, AddressOf closeButton_Click
   End Sub

   ''' <summary>
   ''' Call after Load, because the focus choice reads originalSubscription: a new subscription
   ''' focuses the URL box, while an edit focuses the name, since its URL is read-only. Enter then
   ''' triggers Save and Escape closes the panel.
   ''' </summary>
   Public Sub CompleteInitialisation(ByVal parent As MusicBee.Controls.Form)
      If originalSubscription Is Nothing Then
         subscriptionUrl.Focus()
      Else
         subscriptionName.Focus()
      End If

      parent.AcceptButton = actionButton
      parent.CancelButton = closeButton
   End Sub

   Public Sub Load(ByVal subscription As Subscription)
      ' A subscription that is Nothing or has an empty URL is treated as a new one, so no worker
      ' starts until the user leaves the URL box.
      If subscription Is Nothing OrElse subscription.Url.IsEmpty Then
         originalSubscription = Nothing
         subscriptionUrl.Text = "http://"
         subscriptionUrl.ReadOnly = False
         subscriptionName.Text = ""
         homePage.Text = "http://"
         subscriptionAuthor.Text = ""
         replaceEpisodeAuthor.Checked = False
         subscriptionDescription.Text = ""
         folderGrouping.Text = ""
         overrideSaveToFolder.Checked = False
         saveToFolder.Text = ""
         customiseRulesCheck.Checked = False
         username.Text = ""
         password.Text = ""
         ' The rule drop-downs show the library-wide policies by enum value. Save ignores them
         ' unless customised rules are checked.
         newEpisodesRule.SelectedIndex = CInt(Library.Settings.Subscriptions.DownloadPolicy)
         keepEpisodesRule.SelectedIndex = CInt(Library.Settings.Subscriptions.KeepPolicy)

      Else
         originalSubscription = subscription
         ' The working copy takes the known episodes, so Save can be enabled at once and
         ' ProcessUrl takes its artwork-only path.
         workingSubscription.Episodes = subscription.Episodes
         ' With no episodes yet, Save stays disabled and the loading label stays visible until the
         ' worker fills workingSubscription.
         If subscription.Episodes.Count = 0 Then
            loadingLabel.Visible = True
            actionButton.Enabled = False
         End If

         ' The URL identifies an existing subscription, so it is read-only and skipped in tab
         ' order.
         subscriptionUrl.TabStop = False
         subscriptionUrl.Text = CStr(subscription.Url)
         subscriptionUrl.ReadOnly = True
         subscriptionName.Text = subscription.Name
         subscriptionAuthor.Text = subscription.Author
         replaceEpisodeAuthor.Checked = subscription.OverrideEpisodeAuthor
         homePage.Text = CStr(subscription.HomePage)
         subscriptionDescription.Text = subscription.Description
         folderGrouping.Text = subscription.FolderGrouping
         username.Text = subscription.Username
         password.Text = subscription.Password
         overrideSaveToFolder.Checked = Not subscription.SaveToFolder.IsEmpty
         ' Shows the resolved folder even when no override is set. The checkbox reflects only
         ' whether SaveToFolder itself is set.
         saveToFolder.Text = CStr(SubscriptionManager.GetSubscriptionNonTemplatedFolder(subscription))
         customiseRulesCheck.Checked = subscription.IsCustomisedPolicy
         newEpisodesRule.SelectedIndex = CInt(subscription.NewDownloadPolicy)
         keepEpisodesRule.SelectedIndex = CInt(subscription.Keep)
         ' The drop-downs are only enabled here, never disabled.
         If subscription.IsCustomisedPolicy Then
            newEpisodesRule.Enabled = True
            keepEpisodesRule.Enabled = True
         End If

         ' ProcessUrl reads the array by position: URL, username, password.
         workerThread = New Thread(AddressOf ProcessUrl)
         workerThread.Start(New String() _
            {CStr(subscription.Url), subscription.Username, subscription.Password})
      End If

      Me.EnableActionButton()
      isLoadCompleted = True
   End Sub

#End Region

   Private Sub Abort()
      ' Join waits until the aborted thread has ended, so nothing touches the shared fields after
      ' the reference is dropped.
      If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
         workerThread.Abort()
         workerThread.Join()
         workerThread = Nothing
      End If
   End Sub

#Region "Url verification"
   ''' <summary>
   ''' Runs on the worker thread. If episodes are already known, it only retries the artwork URL
   ''' with a 10 s timeout and ignores failures. Otherwise it fetches and parses the whole feed with
   ''' a 30 s timeout, then downloads the artwork if one was found.
   ''' </summary>
   Private Sub ProcessUrl(ByVal parameter As Object)
      Dim args As String() = CType(parameter, String())
      Dim subscriptionUrl As New Url(args(0))

      Try
         Dim isUrlValid As Boolean = False

         Dim client As New Net.HttpSession
         client.Username = args(1)
         client.Password = args(2)

         ' Clears artwork bytes from an earlier run, so Save never writes a stale image when this
         ' run finds none.
         imageData = Nothing

         If workingSubscription.Episodes.Count > 0 Then
            'subscription previously checked
            isUrlValid = True

            If workingSubscription.ArtworkUrl.IsEmpty Then
               'attempt to download subscription again
               client.Timeout = CType(10000, Duration)

               Try
                  Dim data As String = client.RequestXml(subscriptionUrl)

                  Dim parsedSubscription As New Subscription
                  ' The feed is parsed into a throwaway object, so only its artwork URL is taken
                  ' and the known episodes stay untouched.
                  If Subscription.TryParse(data, parsedSubscription) Then
                     workingSubscription.ArtworkUrl = parsedSubscription.ArtworkUrl
                  End If

               Catch
               End Try
            End If

         Else
            client.Timeout = CType(30000, Duration)
            Dim subscriptionData As String
            Try
               subscriptionData = client.RequestXml(subscriptionUrl)
            Catch
               subscriptionData = Nothing
            End Try

            If Not String.IsNullOrEmpty(subscriptionData) Then
               ' TryParse fills workingSubscription directly, replacing the empty object that
               ' InitiateUrlValidation created.
               If Subscription.TryParse(subscriptionData, workingSubscription) Then
                  ' A feed that parses but has no episodes is reported and the method returns
                  ' early: artwork is skipped and Save stays disabled.
                  If workingSubscription.Episodes.Count = 0 Then
                     MusicBeeApplication.Invoke(New ShowUrlStatusMessageDelegate(AddressOf ShowUrlStatusMessage), _
                        New Object() {Localisation.GetTranslation("Sub.msg.TsUcltHp", "The subscription URL contains links to HTML pages. MusicBee only supports subscriptions that contain direct links to the audio files.")})
                     Return
                  End If

                  isUrlValid = True
                  MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                        ShowUrlStatusMessage("")

                                        If Me.subscriptionName.Text.Length = 0 Then
                                           Me.subscriptionName.Text = workingSubscription.Name
                                        End If

                                        If Me.homePage.Text.Length = 0 OrElse String.Compare(Me.homePage.Text, "http://", StringComparison.OrdinalIgnoreCase) = 0 Then
                                           Me.homePage.Text = CStr(workingSubscription.HomePage)
                                        End If

                                        If Me.subscriptionAuthor.Text.Length = 0 Then
                                           Me.subscriptionAuthor.Text = workingSubscription.Author
                                        End If

                                        If Me.subscriptionDescription.Text.Length = 0 Then
                                           Me.subscriptionDescription.Text = workingSubscription.Description
                                        End If

                                        If Me.folderGrouping.Text.Length = 0 Then
                                           Me.folderGrouping.Text = workingSubscription.FolderGrouping
                                        End If

                                        Me.loadingLabel.Visible = False
                                        Me.actionButton.Cursor = Cursors.Default
                                        ' Re-evaluated now that workingSubscription has at least
                                        ' one episode.
                                        EnableActionButton()
                                     End Sub))
               End If
            End If
         End If

         ' Artwork is fetched only for a validated feed with a web-scheme artwork URL. The MIME
         ' type is checked first, and anything not starting with "image" is dropped. On any
         ' failure imageData stays Nothing, so Save keeps the existing artwork URL.
         If isUrlValid AndAlso Not workingSubscription.ArtworkUrl.IsEmpty AndAlso workingSubscription.ArtworkUrl.Scheme = UrlScheme.Web Then
            Try
               Dim mimeType As String = Net.HttpSession.RequestMimeType(workingSubscription.ArtworkUrl, CType(10000, Duration))
               If Not mimeType.StartsWith("image", StringComparison.OrdinalIgnoreCase) Then
                  imageData = Nothing
               Else
                  imageData = DownloadManager.DownloadData(workingSubscription.ArtworkUrl)
               End If
            Catch
               imageData = Nothing
            End Try
         End If

         ' Reached when the fetch or the parse failed on the full path. ShowUrlStatusMessage hides
         ' the loading label and Save stays disabled.
         If Not isUrlValid Then
            MusicBeeApplication.Invoke(New ShowUrlStatusMessageDelegate(AddressOf ShowUrlStatusMessage), New Object() {Localisation.GetTranslation("Sub.msg.Utvtvotu", "Unable to verify the validity of this URL")})
         End If

      Catch ex As ThreadAbortException
      Catch ex As Exception
         ' An abort from InitiateUrlValidation falls into the silent ThreadAbortException branch
         ' above. Any other error is logged and shown beside the URL.
         ErrorHandler.LogError(ex)
         MusicBeeApplication.Invoke(New ShowUrlStatusMessageDelegate(AddressOf ShowUrlStatusMessage), New Object() {Localisation.GetTranslation("Sub.msg.Utvtvotu", "Unable to verify the validity of this URL") & " - " & ex.Message})
      End Try
   End Sub
   Private Delegate Sub ShowUrlStatusMessageDelegate(ByVal message As String)
   ''' <summary>
   ''' Always called on the UI thread. An empty message clears the error icon.
   ''' </summary>
   Private Sub ShowUrlStatusMessage(ByVal message As String)
      loadingLabel.Visible = False
      actionButton.Cursor = Cursors.Default
      errorProvider.SetError(subscriptionUrl, message)
   End Sub

   ''' <summary>
   ''' Any URL edit clears the error, but the button still needs episodes from the last successful
   ''' check.
   ''' </summary>
   Private Sub subscriptionUrl_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
      Me.EnableActionButton()
      errorProvider.SetError(subscriptionUrl, "")
   End Sub
   Private Sub subscriptionUrl_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
      If subscriptionUrl.Text.EndsWith("?format=pcast", StringComparison.OrdinalIgnoreCase) Then
         subscriptionUrl.Text = subscriptionUrl.Text.Substring(0, subscriptionUrl.Text.Length - 13)
      End If

      If originalSubscription Is Nothing AndAlso subscriptionUrl.Text.Length > 0 AndAlso subscriptionUrl.Text <> "http://" Then
         actionButton.Enabled = False
         loadingLabel.Visible = True
         Me.InitiateUrlValidation()
      End If
   End Sub
   Private Sub password_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
      ' Revalidates only when the box reports a modification. This applies to edits too, replacing
      ' workingSubscription and refetching the whole feed.
      If username.Text.Length > 0 AndAlso password.Text.Length > 0 AndAlso e.IsModified Then
         Me.InitiateUrlValidation()
      End If
   End Sub
   ''' <summary>
   ''' Abort any running check and wait for it, then start from an empty working subscription
   ''' without touching the original's episodes. Having no episodes keeps Save
   ''' disabled until the new check succeeds, and makes ProcessUrl do a full feed parse instead of
   ''' only the artwork retry.
   ''' </summary>
   Private Sub InitiateUrlValidation()
      If workerThread IsNot Nothing AndAlso workerThread.IsAlive Then
         workerThread.Abort()
         workerThread.Join()
      End If
      workingSubscription = New Subscription
      workerThread = New Thread(AddressOf ProcessUrl)
      ' As a background thread, it does not keep the process alive if the application exits
      ' mid-check.
      workerThread.IsBackground = True
      ' The text passes through Url and back to a string before it reaches ProcessUrl.
      workerThread.Start(New String() _
         {CStr(New Url(subscriptionUrl.Text)), username.Text, password.Text})
   End Sub

   Private Sub overrideSaveToFolder_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
      ' The folder box and its selector button follow the override checkbox together.
      saveToFolder.Enabled = overrideSaveToFolder.Checked
      saveToFolder.Selector.Enabled = overrideSaveToFolder.Checked
   End Sub
   Private Sub saveToFolderSelector_Click(ByVal sender As Object, ByVal e As EventArgs)
      Using dialog As New FolderBrowser
         ' An empty box opens the browser at the "Podcasts" folder under the library root.
         If saveToFolder.Text.Length = 0 Then
            dialog.SelectedPath = FolderLocation.BuildPath(Library.RootFolderPath, "Podcasts")
         Else
            dialog.SelectedPath = CType(saveToFolder.Text, FolderLocation)
         End If
         dialog.Description = Localisation.GetTranslation("Sub.msg.Stffpdftso", "Select the folder for podcast downloads for this subscription only:")
         If dialog.ShowDialog(Me) = DialogResult.OK Then
            saveToFolder.Text = CStr(dialog.SelectedPath)
            saveToFolder.Focus()
         End If
      End Using
   End Sub
#End Region

   ''' <summary>
   ''' The rule drop-downs are editable only while customised rules are checked, matching what Save
   ''' reads.
   ''' </summary>
   Private Sub customiseRulesCheck_Click(ByVal sender As Object, ByVal e As EventArgs)
      If customiseRulesCheck.Checked Then
         newEpisodesRule.Enabled = True
         keepEpisodesRule.Enabled = True
      Else
         newEpisodesRule.Enabled = False
         keepEpisodesRule.Enabled = False
      End If
   End Sub

   ''' <summary>
   ''' Returns the saved subscription, or Nothing after reporting an error. The click handler closes
   ''' the panel only on a non-Nothing result.
   ''' </summary>
   Private Function Save() As Subscription
      Me.Cursor = Cursors.WaitCursor

      Try
         subscriptionAuthor.Text = subscriptionAuthor.Text.Trim
         ' A blank author cannot override the episodes' artist.
         If subscriptionAuthor.Text.Length = 0 Then
            replaceEpisodeAuthor.Checked = False
         End If

         Dim destinationFolder As FolderLocation
         Dim workingSub As Subscription

         ' For a new subscription, the working copy becomes the subscription and every episode is
         ' flagged as brand new. Because there is no previous folder, no move happens.
         If originalSubscription Is Nothing Then
            destinationFolder = FolderLocation.Empty
            workingSub = workingSubscription

            For Each episode As PodcastEpisode In workingSub.Episodes
               episode.BrandNewEpisode = True
               If replaceEpisodeAuthor.Checked Then
                  episode(TagCode.Artist) = subscriptionAuthor.Text
               End If
            Next

         Else
            ' For an edit, the original object and its id are kept, while check times and episodes
            ' come from the working copy. The episodes are re-stamped with the original's
            ' SubscriptionId.
            destinationFolder = SubscriptionManager.GetSubscriptionNonTemplatedFolder(originalSubscription)
            workingSub = originalSubscription
            workingSub.LastChecked = workingSubscription.LastChecked
            workingSub.LastPublished = workingSubscription.LastPublished
            workingSub.Episodes = workingSubscription.Episodes

            For Each episode As PodcastEpisode In workingSub.Episodes
               episode.SubscriptionId = workingSub.SubscriptionId
               If replaceEpisodeAuthor.Checked Then
                  episode(TagCode.Artist) = subscriptionAuthor.Text
               End If
            Next
         End If

         workingSub.Url = CType(subscriptionUrl.Text, Url)
         workingSub.Name = subscriptionName.Text
         workingSub.Author = subscriptionAuthor.Text
         workingSub.OverrideEpisodeAuthor = replaceEpisodeAuthor.Checked
         workingSub.HomePage = If(homePage.Text.Length = 0 OrElse String.Compare(homePage.Text, "http://", StringComparison.OrdinalIgnoreCase) = 0, Url.Empty, New Url(homePage.Text))
         workingSub.Description = subscriptionDescription.Text
         workingSub.FolderGrouping = folderGrouping.Text
         workingSub.Username = If(String.IsNullOrEmpty(username.Text), Nothing, username.Text)
         ' Both credentials depend on the username: a password without a username is stored as
         ' Nothing.
         workingSub.Password = If(String.IsNullOrEmpty(username.Text), Nothing, password.Text)

         workingSub.IsCustomisedPolicy = customiseRulesCheck.Checked
         ' Without customised rules, the library defaults are stored, whatever the drop-downs
         ' show.
         If Not workingSub.IsCustomisedPolicy Then
            workingSub.Keep = Library.Settings.Subscriptions.KeepPolicy
            workingSub.NewDownloadPolicy = Library.Settings.Subscriptions.DownloadPolicy
         Else
            workingSub.Keep = CType(keepEpisodesRule.SelectedIndex, SubscriptionKeepOption)
            workingSub.NewDownloadPolicy = CType(newEpisodesRule.SelectedIndex, SubscriptionDownloadPolicy)
         End If

         ' An override that is checked but left empty is stored as Empty, the same as no override.
         If Not overrideSaveToFolder.Checked OrElse saveToFolder.Text.Length = 0 Then
            workingSub.SaveToFolder = FolderLocation.Empty
         Else
            workingSub.SaveToFolder = New FolderLocation(saveToFolder.Text)
         End If

         Dim newDestinationFolder As FolderLocation = SubscriptionManager.GetSubscriptionNonTemplatedFolder(workingSub)
         ' Resolved folders are compared before and after the edit, for existing subscriptions
         ' only. If one of this subscription's episodes is playing, playback stops before the
         ' custom path is applied.
         If Not destinationFolder.IsEmpty AndAlso newDestinationFolder <> destinationFolder Then
            For Each file As PodcastEpisode In workingSub.Episodes
               If Player.IsFilePlaying(file, True) Then
                  Player.StopNow(False)
                  Exit For
               End If
            Next
            SubscriptionManager.SetSubscriptionsCustomPath(workingSub)
         End If

         ' Downloaded artwork is re-encoded as JPEG into the cache, named after the subscription.
         ' A different local file the old URL pointed to is deleted, and any failure keeps the
         ' previous artwork URL.
         If imageData.HasValue Then
            Try
               Dim imageUrl As Url = FileLocation.BuildUrl(ResourceCacheManager.SubscriptionImagesCachePath, FileLocation.GetLocalFilename(workingSub.Name) & ".jpg")
               ImagingHelper.Save(ImagingHelper.GetImageData(imageData, ImageFormat.Jpeg, Drawing.Size.Empty), imageUrl)
               If workingSub.ArtworkUrl.Scheme = UrlScheme.File AndAlso imageUrl <> workingSub.ArtworkUrl AndAlso Win32.NativeIO.File.Exists(workingSub.ArtworkUrl) Then
                  StorageManager.DeleteFile(workingSub.ArtworkUrl, True, True)
               End If
               workingSub.ArtworkUrl = imageUrl
            Catch
            End Try
         End If
         workingSub.ResetArtwork()

         ' Every episode either links to the subscription artwork or has its artwork cleared when
         ' there is none.
         For Each episode As PodcastEpisode In workingSub.Episodes
            If workingSub.ArtworkUrl.IsEmpty Then
               episode.Artwork.Clear()
            Else
               episode.Artwork.SetPrimaryPicture(New PictureInformation(PictureCategory.FrontCover, Nothing, PictureLocations.LinkToSource, workingSub.ArtworkUrl, Nothing))
            End If
         Next

         ' Uses workingSubscription's episodes, which workingSub took over in both branches above.
         For Each episode As PodcastEpisode In workingSubscription.Episodes
            FileManager.UpdateCache(episode)
         Next

         SubscriptionManager.Save(workingSub, True)

         Return workingSub

      Catch ex As Exception
         ErrorHandler.ReportError(ex, Nothing)
         Return Nothing

      Finally
         ' Restores the cursor on both success and error.
         Me.Cursor = Cursors.Default
      End Try
   End Function

   Private Sub EnableActionButton()
      actionButton.Enabled = subscriptionUrl.Text.Length > 0 AndAlso String.Compare(subscriptionUrl.Text, "http://", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso workingSubscription.Episodes.Count > 0 AndAlso Not Settings.EnvironmentSettings.ApplicationLocked
   End Sub

   Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      Dim result As Subscription = Me.Save
      If result IsNot Nothing Then OnPanelClosing(DialogResult.OK, result)
   End Sub
   Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
      OnPanelClosing(DialogResult.Cancel)
   End Sub

#Region "Data"
   Private isLoadCompleted As Boolean = False
   ''' <summary>
   ''' Nothing means a new subscription. This chooses whether the URL is editable and which branch
   ''' Save takes.
   ''' </summary>
   Private originalSubscription As Subscription = Nothing
   ''' <summary>
   ''' Filled by the worker thread and read by Save on the UI thread. InitiateUrlValidation replaces
   ''' it with a fresh object on each check.
   ''' </summary>
   Private workingSubscription As New Subscription
   ''' <summary>
   ''' Artwork bytes from the latest check, or Nothing when none were found or the download failed.
   ''' </summary>
   Private imageData As BufferedData
   ''' <summary>
   ''' The current check. InitiateUrlValidation aborts and joins any live one before starting
   ''' another.
   ''' </summary>
   Private workerThread As Thread
#End Region

End Class
