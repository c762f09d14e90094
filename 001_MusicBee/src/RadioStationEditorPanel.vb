#Region " Using "

Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Settings
Imports System.IO
Imports System.Threading

#End Region

#Region " RadioStationEditorPanel Class "

Partial Friend NotInheritable Class RadioStationEditorPanel
    Inherits Controls.DesignerPanel

#Region " Class Member Declarations "

    ''' <summary>
    ''' Becomes True only through SetDirty, so changes made while Load is filling the controls never
    ''' count; Save resets it after a successful write.
    ''' </summary>
    Private isDirty As Boolean = False

    ''' <summary>
    ''' The station being edited: a clone of the loaded station, or a new MediaFile, so edits never
    ''' touch the original until Save.
    ''' </summary>
    Private workingStation As MediaFile
    Private workingPicture As Media.Picture

    ''' <summary>
    ''' The station passed to Load, or Nothing when adding; Save compares its Url to detect a
    ''' changed address.
    ''' </summary>
    Private originalStation As MediaFile

    ''' <summary>
    ''' The thread running ProcessUrl for the most recent URL lookup, if any.
    ''' </summary>
    Private backgroundThread As Thread
    ''' <summary>
    ''' Set at the end of Load so that picture and text events raised while populating controls do
    ''' not mark the panel dirty.
    ''' </summary>
    Private isLoadCompleted As Boolean = False

    Private stationPictureContextMenu As PictureBoxContextMenu = Nothing

#End Region

#Region " Initialisation "

    Public Sub New()
        MyBase.New()

        ' Layout stays suspended while translation, font scaling and label fitting change control
        ' sizes, so the layout runs once at ResumeLayout.
        SuspendLayout()

        'The InitializeComponent() call is required for Windows Forms designer support.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Localisation.SetTranslatedValues("RSE", Controls)
        ScaleToFont()

        errorProvider.SetIconAlignment(urlCheck, ErrorIconAlignment.MiddleRight)
        stationPicture.Text = Localisation.GetTranslation("RSE.msg.riclchpic", "right click to choose a picture")

        Dim g As String() = ReferenceData.List(TagCode.Genre)

        ' A blank first entry lets the genre be left unset.
        genre.AddItem("")
        genre.AddItems(g)

        stationPictureContextMenu = New PictureBoxContextMenu(stationPicture, Nothing, Nothing, Nothing)
        stationPicture.ContextMenuStrip = stationPictureContextMenu

        MusicBee.Controls.Form.FitToPrompts(New Win32Control() {subscriptionNameLabel, bitrateLabel, categoryLabel, genreLabel}, _
                                            New Win32Control() {subscriptionName, bitrateValue, category, genre})

        ResumeLayout()

        ' Handlers are attached only after all setup, so the constructor's own changes to the
        ' controls raise none of them.
        AddHandler subscriptionUrl.TextChanged, AddressOf subscriptionUrl_TextChanged
        AddHandler subscriptionUrl.Leave, AddressOf subscriptionUrl_Leave
        AddHandler subscriptionName.TextChanged, AddressOf subscription_TextChanged
        AddHandler stationPicture.PictureChanging, AddressOf stationPicture_PictureChanging
        AddHandler closeButton.Click, AddressOf closeButton_Click
        AddHandler actionButton.Click, AddressOf actionButton_Click
    End Sub

    ''' <summary>
    ''' Needs the hosting form, so it runs after construction: Enter triggers the action button and
    ''' Escape the close button.
    ''' </summary>
    Public Sub CompleteInitialisation(ByVal parent As Controls.Form)
        subscriptionUrl.Focus()
        parent.AcceptButton = actionButton
        parent.CancelButton = closeButton
    End Sub

#End Region

#Region " Load / Save "

    ''' <summary>
    ''' Example: clean panel gives OK; dirty and Yes with a successful save falls through to OK; Yes
    ''' with a failed save, or Cancel, gives Cancel; No gives No without saving.
    ''' </summary>
    Public Function ConfirmClose() As DialogResult
        If isDirty Then
            Select Case ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, _
                     Localisation.GetTranslation("RSE.msg.Trsihbm-dy", "This radio station information has been modified - do you want to save the changes?"), _
                     MessageBoxButtons.YesNoCancel, DialogResult.Yes)
                Case DialogResult.Yes
                    If Not Save() Then Return Windows.Forms.DialogResult.Cancel
                Case DialogResult.No
                    Return Windows.Forms.DialogResult.No
                Case Else
                    Return Windows.Forms.DialogResult.Cancel
            End Select
        End If

        Return Windows.Forms.DialogResult.OK
    End Function

    Public Shadows Sub Load(ByVal station As MediaFile)
        ' A missing station or one with an empty Url is treated as a new station.
        If station Is Nothing OrElse station.Url.IsEmpty Then
            originalStation = Nothing
            workingStation = New MediaFile : workingStation.Url = "http://"
            workingPicture = Nothing
            Me.Text = Localisation.GetTranslation("RSE.msg.AdRaSt", "Add Radio Station")
            subscriptionUrl.Text = "http://"
            subscriptionUrl.ReadOnly = False
            subscriptionDescription.Text = ""
        Else
            workingStation = station.Clone
            Dim pictures As List(Of Picture) = station.GetPictures
            workingPicture = If(pictures.Count = 0, Nothing, pictures(0))
            originalStation = station
            Me.Text = station(TagCode.Title)
            ' Runs before isLoadCompleted is set, so the PictureChanging handler ignores this
            ' load.
            stationPicture.Load(workingPicture)
            subscriptionUrl.Text = station.Url
            subscriptionName.Text = station(TagCode.Title)
            homePage.Text = station(TagCode.Origin)
            bitrateValue.Text = station(TagCode.FileBitrate)
            format.Text = station(TagCode.FileFormat)
            category.Text = station(TagCode.Category)
            genre.Text = station(TagCode.Genre)
            subscriptionDescription.Text = station(TagCode.Comment)
            ' Flags are stored as tag strings: any non-empty LastFmScrobble means checked, Encoder
            ' "1" sets asciiCheck, and RememberPlaybackPosition "0" sets autoOpenHomePage,
            ' matching the values Save writes.
            lastFmScrobbleCheck.Checked = station(TagCode.LastFmScrobble).Length > 0
            asciiCheck.Checked = (station(TagCode.Encoder) = "1")
            autoOpenHomePage.Checked = (station(TagCode.RememberPlaybackPosition) = "0")
            ActiveControl = subscriptionName
        End If

        ' Runs for both branches so the button state reflects the loaded URL and name.
        EnabledActionButton()
        isLoadCompleted = True
    End Sub

    Private Function Save() As Boolean
        Cursor = Cursors.WaitCursor
        Try
            ' All fields are read back from the controls, so values ProcessUrl placed in
            ' workingStation are overwritten by whatever the controls now show.
            workingStation.Category = Media.MediaCategory.Radio
            workingStation(TagCode.Title) = subscriptionName.Text
            workingStation(TagCode.Origin) = homePage.Text
            workingStation(TagCode.Genre) = genre.Text
            workingStation(TagCode.Category) = category.Text
            Dim br As New Bitrate : br.TryParse(bitrateValue.Text)
            workingStation.Bitrate = br
            workingStation(TagCode.FileFormat) = format.Text
            workingStation(TagCode.Comment) = subscriptionDescription.Text
            ' Duration -1 is written on every save.
            workingStation.Duration = -1
            workingStation(TagCode.LastFmScrobble) = If(lastFmScrobbleCheck.Checked, "T", "")
            workingStation(TagCode.Encoder) = If(asciiCheck.Checked, "1", "")
            workingStation(TagCode.RememberPlaybackPosition) = If(autoOpenHomePage.Checked, "0", "")

            ' When the address was edited, the old entry is deleted before the new one is cached,
            ' so the station is not kept under both URLs.
            If originalStation IsNot Nothing AndAlso workingStation.Url <> originalStation.Url Then
                FileManager.DeleteFile(originalStation)
            End If

            FileManager.UpdateCache(workingStation)
            isDirty = False
            MusicBeeApplication.OnNotifyFilesUpdated(New Media.MediaFile() {workingStation}, TagCode.None, False)
            MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation(ContentType.Radio))
            Return True
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
            Return False
        Finally
            Cursor = Cursors.Default
        End Try
    End Function

#End Region

#Region " Helper Methods "

    ''' <summary>
    ''' Stops a running lookup thread and waits for it to end before clearing the reference.
    ''' </summary>
    Private Sub Abort()
        If backgroundThread IsNot Nothing AndAlso backgroundThread.IsAlive Then
            backgroundThread.Abort()
            backgroundThread.Join()
            backgroundThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Ignored until Load has finished.
    ''' </summary>
    Private Sub SetDirty()
        If isLoadCompleted Then
            isDirty = True
        End If
    End Sub

#End Region

#Region " Event Handlers / Dispatchers "
    Private Sub subscriptionUrl_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Only user typing marks the panel dirty and updates the working URL; programmatic
        ' changes, such as the Load values, only refresh the button and clear the error.
        If e.Source = TextChangeSource.User Then
            SetDirty()
            workingStation.Url = New Url(subscriptionUrl.Text.Trim)
        End If

        EnabledActionButton()
        ' Clears any earlier lookup error, since it applied to the previous text.
        errorProvider.SetError(urlCheck, "")
    End Sub

    Private Sub subscriptionUrl_Leave(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' A lookup still running for an earlier URL is aborted and joined so its results cannot
        ' land after the new one.
        If backgroundThread IsNot Nothing AndAlso backgroundThread.IsAlive Then
            backgroundThread.Abort()
            backgroundThread.Join()
        End If

        If e.IsModified AndAlso Not workingStation.Url.IsEmpty AndAlso workingStation.Url <> "http://" Then
            backgroundThread = New Thread(AddressOf ProcessUrl)
            backgroundThread.IsBackground = True
            backgroundThread.Start(workingStation.Url)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the background thread; every control access goes through MusicBeeApplication.Invoke
    ''' onto the UI thread.
    ''' </summary>
    Private Sub ProcessUrl(ByVal parameter As Object)
        Dim streamUrl As Url = parameter
        Try
            Dim stationInfo As MediaFile = Player.GetStreamInformation(streamUrl)
            ' Nothing means the stream could not be reached, reported as a plain error without the
            ' HTML-page dialog.
            If stationInfo Is Nothing Then
                MusicBeeApplication.Invoke(New ShowUrlStatusMessageDelegate(AddressOf ShowUrlStatusMessage), _
                                           New Object() {False, Localisation.GetTranslation("RSE.msg.Utcttu", "Unable to connect to this url")})
            Else
                MusicBeeApplication.Invoke(New MethodInvoker(
                  Sub()
                      ' Only empty fields are filled, so anything the user already typed wins; the
                      ' station's Album tag supplies the name.
                      If subscriptionName.Text.Length = 0 Then subscriptionName.Text = stationInfo(TagCode.Album)
                      If format.Text.Length = 0 Then format.Text = stationInfo(TagCode.FileFormat) : workingStation(TagCode.FileFormat) = stationInfo(TagCode.FileFormat)
                      If genre.Text.Length = 0 Then genre.Text = stationInfo(TagCode.Genre) : workingStation(TagCode.Genre) = stationInfo(TagCode.Genre)
                      If category.Text.Length = 0 Then category.Text = stationInfo(TagCode.Category) : workingStation(TagCode.Category) = stationInfo(TagCode.Category)
                      If bitrateValue.Text.Length = 0 Then bitrateValue.Text = stationInfo(TagCode.FileBitrate) : workingStation.Bitrate = stationInfo.Bitrate
                      If subscriptionDescription.Text.Length = 0 Then subscriptionDescription.Text = stationInfo(TagCode.Comment) : workingStation(TagCode.Comment) = stationInfo(TagCode.Comment)
                      EnabledActionButton()
                  End Sub))
            End If
        Catch ex As ThreadAbortException

        Catch ex As Exception
            ' An InvalidDataException is passed as linkIsHtmlPage True, which makes
            ' ShowUrlStatusMessage explain that a web page was entered instead of a stream.
            MusicBeeApplication.Invoke(New ShowUrlStatusMessageDelegate(AddressOf ShowUrlStatusMessage), _
                                       New Object() {TypeOf (ex) Is InvalidDataException, Localisation.GetTranslation("RSE.msg.Utvtvotu", "Unable to verify the validity of this url")})
        End Try
    End Sub

    Private Delegate Sub ShowUrlStatusMessageDelegate(ByVal linkIsHtmlPage As Boolean, ByVal message As String)
    ''' <summary>
    ''' Runs on the UI thread; the message is shown as the error icon beside urlCheck.
    ''' </summary>
    Private Sub ShowUrlStatusMessage(ByVal linkIsHtmlPage As Boolean, ByVal message As String)
        EnabledActionButton()

        If linkIsHtmlPage Then
            ConfirmationDialog.ShowError(Localisation.GetTranslation("RSE.msg.TleitHpfts", "The link entered is the HTML page for the station website. You need to enter the listening stream link which may be listed on the station website"))
        End If

        errorProvider.SetError(urlCheck, message)
    End Sub

    Private Sub stationPicture_PictureChanging(ByVal sender As Object, ByVal e As PictureChangingEventArgs)
        If isLoadCompleted Then
            Cursor = Cursors.WaitCursor
            Try
                Dim data As BufferedData
                Dim pic As Media.Picture
                ' Without an existing picture a new Special picture is built from the incoming
                ' data, or from empty data when no artwork arrived; otherwise the existing picture
                ' is reused and its old data kept in data for rollback.
                If workingPicture Is Nothing Then
                    data = New BufferedData
                    pic = New Media.Picture(Media.PictureCategory.Special, If(e.SourceArtwork Is Nothing, New BufferedData, e.SourceArtwork.ImageData))
                Else
                    pic = workingPicture
                    data = pic.Data
                    pic.Data = If(e.SourceArtwork Is Nothing, New BufferedData, e.SourceArtwork.ImageData)
                End If

                ' If saving the artwork information is declined, the change is cancelled and the
                ' previous image data restored on the picture.
                If Not ArtworkHelper.GetSaveArtworkToInformation(Me, workingStation, pic, e.SourceUrl, e.SourceArtwork, -1) Then
                    e.Cancel = True
                    pic.Data = data
                    Return
                End If
                ' No artwork or empty image data means the picture was cleared: the panel is
                ' marked dirty but workingPicture is not replaced.
                If e.SourceArtwork Is Nothing OrElse e.SourceArtwork.ImageData.IsNothing Then
                    SetDirty()
                    Return
                End If

                SetDirty()
                workingPicture = pic
                ' The new picture becomes the station's primary artwork.
                workingStation.Artwork.SetPrimaryPicture(pic.Properties)
            Finally
                Cursor = Cursors.Default
            End Try
        End If
    End Sub

    Private Sub subscription_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Unlike the URL handler, programmatic changes to the name, such as those from ProcessUrl,
        ' leave the button alone here; ProcessUrl refreshes it itself.
        If e.Source = TextChangeSource.User Then
            SetDirty()
            EnabledActionButton()
        End If
    End Sub

    Private Sub EnabledActionButton()
        actionButton.Enabled = (subscriptionUrl.Text.Length > 0 AndAlso _
            String.Compare(subscriptionUrl.Text, "http://", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
            subscriptionName.Text.Length > 0 AndAlso _
            Not EnvironmentSettings.ApplicationLocked)
    End Sub

    Private Sub actionButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The panel closes with OK only when Save succeeds; a failed save leaves it open.
        If Save() Then OnPanelClosing(DialogResult.OK)
    End Sub

    Private Sub closeButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim confirmResult As DialogResult = ConfirmClose()
        If confirmResult <> Windows.Forms.DialogResult.Cancel Then
            ' Close after a save or with nothing changed reports OK; discarding changes with No
            ' reports Cancel; Cancel in the prompt keeps the panel open.
            OnPanelClosing(If(confirmResult = Windows.Forms.DialogResult.OK, Windows.Forms.DialogResult.OK, Windows.Forms.DialogResult.Cancel))
        End If
    End Sub

#End Region

End Class

#End Region
