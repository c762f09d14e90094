' Editor form for adding or changing a radio station. LoadStation starts either a new station or a
' clone of an existing one and fills the controls. URL edits start a background probe that fills
' empty fields on the UI thread. Saving writes the controls onto the clone, keeps
' RadioPanelSettings.Folders in step with category use, replaces the library entry when the URL
' changed and refreshes the radio view. TransferBatch groups conversion jobs and collects the
' successful copy targets, and ItemOrderComparer orders playlist files around
' AppState.AppHost.hxn.
#Region "Imports"

Imports System.IO
Imports System.Threading
Imports MusicBee.Media

#End Region

Partial Friend NotInheritable Class RadioStationEditor

#Region "Fields"

    ''' <summary>
    ''' Working copy that every edit and the save go to; it is either a clone of the loaded station
    ''' or a new station.
    ''' </summary>
    Private editedStation As MediaFile
    Private stationArtwork As PictureInfo
    ''' <summary>
    ''' Nothing for a new station. Otherwise it is left out of the category in-use check, and it is
    ''' deleted when the URL changes.
    ''' </summary>
    Private originalStation As MediaFile
    ''' <summary>
    ''' Only the latest probe is kept; a running one is aborted before a new one starts.
    ''' </summary>
    Private checkThread As Thread
    ''' <summary>
    ''' Image drops are ignored until LoadStation has finished.
    ''' </summary>
    Private isLoaded As Boolean = False
    ''' <summary>
    ''' Set by a drop whose e.rcx is empty. It makes the save refresh thumbnails and call
    ''' ImageLoader.ezv.
    ''' </summary>
    Private artworkChanged As Boolean = False
    Private ReadOnly artworkMenu As TrackContextMenu

    ''' <summary>
    ''' Lets the worker thread hand its result to ShowUrlResult on the UI thread.
    ''' </summary>
    Private Delegate Sub UrlErrorCallback(ByVal isWebPage As Boolean, ByVal errorText As String)

#End Region

#Region "Ctor"

    Public Sub New()
        SuspendLayout()
        InitializeComponent()
        Localiser.ApplyTranslations("RSE", Controls)
        ResizeAndTheme()

        urlErrorProvider.SetIconAlignment(DirectCast(urlLabel, Control), ErrorIconAlignment.MiddleRight)
        artworkBox.Text = Localiser.GetText("RSE.msg.riclchpic", "right click to choose a picture")
        ' The genre and folder lists both start with an empty entry, so no value can be chosen.
        Dim genres As String() = TagVocabulary.GetTagValues()(TagCode.Genres)
        genreComboBox.slt("")
        genreComboBox.slu(genres)
        categoryLabel.Text = Localiser.GetText("Sub.ctl.B3E475EA", "folder:")
        categoryComboBox.slt("")
        If SettingsHub.RadioPanelSettings.Folders IsNot Nothing Then
            ' Folders is one string split on the null character, with empty parts dropped.
            categoryComboBox.slu(SettingsHub.RadioPanelSettings.Folders.Split(New Char(0) {}, StringSplitOptions.RemoveEmptyEntries))
        End If
        artworkMenu = New TrackContextMenu(artworkBox, Nothing, Nothing, Nothing)
        artworkBox.ContextMenuStrip = DirectCast(artworkMenu, ContextMenuStrip)
        FormBase.amof(New TooltipControl() {titleLabel, bitrateLabel, categoryLabel, genreLabel}, New TooltipControl() {titleTextBox, bitrateTextBox, categoryComboBox, genreComboBox})
        okButton.ApplyButtonType(ArrangeMode.Accept)
        cancelButton.ApplyButtonType(ArrangeMode.Cancel)
        ResumeLayout()
        urlTextBox.ajyk(AddressOf UrlTextValidated)
        urlTextBox.ajym(AddressOf UrlTextChanged)
        ' A title edit marks the form dirty and rechecks OK, because OK needs a title.
        titleTextBox.ajyk(Sub(sender As Object, e As TrackChangedEventArgs)
                              If e.Track = ValidationFlag.Changed Then
                                  SetDirty(True)
                                  UpdateOkButton()
                              End If
                          End Sub)
        ' Reuses the existing artwork object if there is one, swapping in the dropped data and
        ' clearing its descriptor path. If TryAddArtwork refuses, the drop is cancelled and the
        ' old data restored. The picture is kept and attached to editedStation only when the drop
        ' carries non-empty data.
        artworkBox.AddImageDropHandler(Sub(sender As Object, e As ArtworkDropEventArgs)
                                           If isLoaded Then
                                               Dim previousData As ByteBuffer
                                               Dim picture As PictureInfo
                                               If stationArtwork Is Nothing Then
                                                   previousData = Nothing
                                                   picture = New PictureInfo(PictureType.StationLogo, e.rcw.epy)
                                               Else
                                                   picture = stationArtwork
                                                   previousData = picture.Data
                                                   picture.Data = e.rcw.epy
                                                   picture.Descriptor.vbm(FilePath2.Empty)
                                               End If
                                               If Not ArtworkService.TryAddArtwork(Me, editedStation, picture, e.rcx, e.rcw, -1) Then
                                                   e.Cancel = True
                                                   picture.Data = previousData
                                                   Return
                                               End If
                                               If e.rcx.IsEmpty() Then
                                                   artworkChanged = True
                                               End If
                                               SetDirty(True)
                                               If e.rcw IsNot Nothing AndAlso Not e.rcw.epy.IsEmpty() Then
                                                   stationArtwork = picture
                                                   editedStation.Artwork.alyb(picture.Descriptor)
                                               End If
                                           End If
                                       End Sub)
        AddHandler cancelButton.Click, AddressOf CancelClicked
        AddHandler okButton.Click, AddressOf OkClicked
    End Sub

#End Region

#Region "Methods"

#Region "public"

    Public Sub LoadStation(ByVal station As MediaFile)
        If station Is Nothing OrElse station.Path.IsEmpty() Then
            originalStation = Nothing
            editedStation = New MediaFile() With {.Path = CType("http://", FilePath2), .Category = MediaKind.Radio}
            stationArtwork = Nothing
            Me.Text = Localiser.GetText("RSE.msg.AdRaSt", "Add Radio Station")
            urlTextBox.Text = "http://"
            urlTextBox.aokp = False
            commentTextBox.Text = ""
            categoryComboBox.Text = SettingsHub.RadioPanelSettings.Filter
        Else
            editedStation = station.Clone()
            Dim artworkList As List(Of PictureInfo) = station.GetArtworkList()
            stationArtwork = If(artworkList.Count = 0, Nothing, artworkList(0))
            originalStation = station
            Me.Text = station.GetTagValue(TagCode.Title)
            artworkBox.SetImageSnapshot(stationArtwork)
            urlTextBox.Text = CStr(station.Path)
            titleTextBox.Text = station.GetTagValue(TagCode.Title)
            originTextBox.Text = station.GetTagValue(TagCode.Origin)
            bitrateTextBox.Text = station.GetTagValue(TagCode.FileBitrate)
            fileFormatTextBox.Text = station.GetTagValue(TagCode.FileFormat)
            categoryComboBox.Text = station.GetTagValue(TagCode.Category)
            genreComboBox.Text = station.GetTagValue(TagCode.Genre)
            commentTextBox.Text = station.GetTagValue(TagCode.Comment)
            scrobbleCheckBox.Checked = station.HasTagValue(TagCode.LastFmScrobble)
            ' The checkbox is on only when the tag holds exactly '0', the value the save writes.
            rememberPositionCheckBox.Checked = station.GetTagValue(TagCode.RememberPlaybackPosition) = "0"
            ActiveControl = DirectCast(titleTextBox, Control)
        End If
        UpdateOkButton()
        ' Set last, so drops during loading are ignored.
        isLoaded = True
    End Sub

    ''' <summary>
    ''' Runs once the editor is hosted. Parent must be a FormBase, whose Enter and Esc keys are
    ''' wired to OK and Cancel before the change handlers are hooked.
    ''' </summary>
    Public Overrides Sub __ndef1659a33fcc29f747628c3()
        Dim host As FormBase = DirectCast(Parent, FormBase)
        host.AcceptButton = DirectCast(okButton, IButtonControl)
        host.CancelButton = DirectCast(cancelButton, IButtonControl)
        urlTextBox.FocusControl()
        HookChangeHandlers()
    End Sub

    ''' <summary>
    ''' Always returns True. The category block runs only when the trimmed category differs
    ''' ordinally from the stored one.
    ''' </summary>
    Public Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim station As MediaFile = editedStation

        station.Category = MediaKind.Radio

        station.SetTagValue(TagCode.Title, titleTextBox.Text)
        station.SetTagValue(TagCode.Origin, originTextBox.Text)
        station.SetTagValue(TagCode.Genre, genreComboBox.Text)

        'categories
        Dim oldCategory As String = station.GetTagValue(TagCode.Category)
        Dim newCategory As String = categoryComboBox.Text.Trim()
        If String.Compare(oldCategory, newCategory, StringComparison.Ordinal) <> 0 Then
            ' A case-insensitive set of the existing folders, so 'Jazz' and 'jazz' count as one.
            Dim categories As New HashSet(Of String)(If(SettingsHub.RadioPanelSettings.Folders, "").Split(New Char(0) {}, StringSplitOptions.RemoveEmptyEntries), StringComparer.OrdinalIgnoreCase)

            'Remove old or keep
            If oldCategory.Length > 0 Then
                Dim inUse As Boolean = False
                ' The old folder is kept if any other radio station still uses it; this station is
                ' excluded by both its new and its original path. For example, moving the only
                ' 'Jazz' station to 'Rock' drops 'Jazz' and adds 'Rock'.
                For Each otherStation As MediaFile In AppState.hsm(MediaKind.AllRadio, False)
                    If String.Compare(otherStation.GetTagValue(TagCode.Category), oldCategory, StringComparison.OrdinalIgnoreCase) = 0 AndAlso otherStation.Path <> station.Path AndAlso (originalStation Is Nothing OrElse otherStation.Path <> originalStation.Path) Then
                        'Old category in use by other stations, keep it
                        inUse = True
                        Exit For
                    End If
                Next
                If Not inUse Then
                    'Old category no longer in use, remove it
                    categories.Remove(oldCategory)
                End If
            End If

            'Add new or keep
            If newCategory.Length > 0 Then
                categories.Add(newCategory)
            End If

            station.SetTagValue(TagCode.Category, newCategory)
            SettingsHub.RadioPanelSettings.Folders = TextUtilities.JoinSorted(categories)
        End If

        Dim parsedBitrate As New Bitrate()
        ' The parse result is not checked; the station gets whatever value TryParse leaves.
        parsedBitrate.TryParse(bitrateTextBox.Text)
        station.Bitrate = parsedBitrate
        station.SetTagValue(TagCode.FileFormat, fileFormatTextBox.Text)
        station.SetTagValue(TagCode.Comment, commentTextBox.Text)

        station.Duration = CType(-1, Duration)
        station.SetTagValue(TagCode.ScrobbleFlag, If(scrobbleCheckBox.Checked, "T", ""))
        station.SetTagValue(TagCode.PlaybackPositionFlag, If(rememberPositionCheckBox.Checked, "0", ""))

        ' The drop handler set this flag; thumbnails and the image are refreshed before the
        ' metadata save.
        If artworkChanged Then
            'manually apply artwork update
            ArtworkService2.ArtworkFileCache.RefreshThumbnails(station, False)
            ImageLoader.ezv(stationArtwork.Data, stationArtwork.Descriptor.vbl())
        End If

        ' A changed URL means a new library entry, so the old one is deleted first. A new station
        ' has no entry to delete.
        If originalStation IsNot Nothing AndAlso station.Path <> originalStation.Path Then
            TrackLibrary.DeleteTrack(originalStation)
        End If

        TrackLibrary.SaveMetadata(station)
        ' The saved station goes to Program.UpdateTracks and the radio playlist view key to
        ' StatusReporter.ioi before the dirty flag is cleared.
        Program.UpdateTracks(New MediaFile() {station}, TagCode.None, False)
        StatusReporter.ioi(New ViewKey(PlaylistKind.Radio))
        SetDirty(False)
        Return True
    End Function

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Clicking the form background moves focus off the active editor.
        okButton.FocusControl()
    End Sub

#End Region

#Region "private methods"

    Private Sub UrlTextValidated(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' Only a real change copies the trimmed URL into editedStation.Path. Any previous probe
        ' error is cleared either way.
        If e.Track = ValidationFlag.Changed Then
            SetDirty(True)
            editedStation.Path = New FilePath2(urlTextBox.Text.Trim())
        End If
        UpdateOkButton()
        urlErrorProvider.SetError(DirectCast(urlLabel, Control), "")
    End Sub

    Private Sub UrlTextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        If checkThread IsNot Nothing AndAlso checkThread.IsAlive Then
            checkThread.Abort()
        End If
        If e.IsChanged() AndAlso Not editedStation.Path.IsEmpty() AndAlso editedStation.Path <> "http://" Then
            checkThread = New Thread(AddressOf CheckStreamUrl) With {
                .IsBackground = True
            }
            ' Probes the path last stored by UrlTextValidated, passed as the thread's state.
            checkThread.Start(editedStation.Path)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and touches controls only through Program.InvokeOnUi. When
    ''' PlaybackService.ajlv returns Nothing, a connection error is reported.
    ''' </summary>
    Private Sub CheckStreamUrl(ByVal state As Object)
        Dim url As FilePath2 = DirectCast(state, FilePath2)
        Try
            Dim station As MediaFile = PlaybackService.ajlv(url)
            If station Is Nothing Then
                Program.InvokeOnUi(New UrlErrorCallback(AddressOf ShowUrlResult), New Object() {False, Localiser.GetText("RSE.msg.Utcttu", "Unable to connect to this url")})
            Else
                ' Fills only the fields that are still empty, so typed values are never
                ' overwritten. The editor copy gets the same values.
                Program.InvokeOnUi(New MethodInvoker(Sub()
                                                         If Me.titleTextBox.Text.Length = 0 Then
                                                             ' Prefers the stream's Album tag as the title,
                                                             ' falling back to Title.
                                                             Me.titleTextBox.Text = If(station.HasTagValue(TagCode.Album), station.GetTagValue(TagCode.Album), station.GetTagValue(TagCode.Title))
                                                         End If
                                                         If Me.fileFormatTextBox.Text.Length = 0 Then
                                                             Me.fileFormatTextBox.Text = station.GetTagValue(TagCode.FileFormat)
                                                             Me.editedStation.SetTagValue(TagCode.FileFormat, station.GetTagValue(TagCode.FileFormat))
                                                         End If
                                                         If Me.genreComboBox.Text.Length = 0 Then
                                                             Me.genreComboBox.Text = station.GetTagValue(TagCode.Genre)
                                                             Me.editedStation.SetTagValue(TagCode.Genre, station.GetTagValue(TagCode.Genre))
                                                         End If
                                                         If Me.bitrateTextBox.Text.Length = 0 Then
                                                             Me.bitrateTextBox.Text = station.GetTagValue(TagCode.FileBitrate)
                                                             Me.editedStation.Bitrate = station.Bitrate
                                                         End If
                                                         If Me.commentTextBox.Text.Length = 0 Then
                                                             Me.commentTextBox.Text = station.GetTagValue(TagCode.Comment)
                                                             Me.editedStation.SetTagValue(TagCode.Comment, station.GetTagValue(TagCode.Comment))
                                                         End If
                                                         Me.UpdateOkButton()
                                                     End Sub))
            End If
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' An abort from UrlTextChanged is swallowed by the catch above. Any other exception
            ' shows the verify error, and an InvalidDataException also triggers the web-page
            ' message.
            Program.InvokeOnUi(New UrlErrorCallback(AddressOf ShowUrlResult), New Object() {TypeOf ex Is InvalidDataException, Localiser.GetText("RSE.msg.Utvtvotu", "Unable to verify the validity of this url")})
        End Try
    End Sub

    Private Sub ShowUrlResult(ByVal isWebPage As Boolean, ByVal errorText As String)
        UpdateOkButton()
        If isWebPage Then
            MessageDialog.ShowError(Localiser.GetText("RSE.msg.TleitHpfts", "The link entered is the HTML page for the station website. You need to enter the listening stream link which may be listed on the station website"))
        End If
        urlErrorProvider.SetError(DirectCast(urlLabel, Control), errorText)
    End Sub

    Private Sub UpdateOkButton()
        okButton.EnabledFlag = urlTextBox.Text.Length > 0 AndAlso String.Compare(urlTextBox.Text, "http://", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso titleTextBox.Text.Length > 0 AndAlso Not AppEnvironment.adis
    End Sub

    Private Sub OkClicked(ByVal sender As Object, ByVal e As EventArgs)
        ' The OK result is raised only when the save reports success.
        If __n65d06add8a1d88026296d23c() Then
            RaiseDialogResult(DialogResult.OK)
        End If
    End Sub

    Private Sub CancelClicked(ByVal sender As Object, ByVal e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

#End Region

#End Region

End Class

''' <summary>
''' One batch of conversion jobs with its destination node and caller state. ItemCount is taken at
''' construction and does not follow later changes to Items.
''' </summary>
Friend NotInheritable Class TransferBatch
    Public ReadOnly IsTransfer As Boolean
    Public ReadOnly Items As List(Of ConvertJob)
    Public ReadOnly ItemCount As Integer
    Public ReadOnly Destination As MediaNode2
    Public Label As String
    Public ReadOnly Tag As Object

    Public Sub New(ByVal isTransferBatch As Boolean, ByVal jobs As List(Of ConvertJob), ByVal targetNode As MediaNode2, ByVal userState As Object)
        Me.IsTransfer = isTransferBatch
        Me.Items = jobs
        Me.ItemCount = jobs.Count
        Me.Destination = targetNode
        Me.Tag = userState
    End Sub

    ''' <summary>
    ''' Returns the Target of each synchronised copy, copy or move job that has no Error. Other
    ''' actions and failed jobs are skipped.
    ''' </summary>
    Public Function CollectPendingFiles() As List(Of MediaFile)
        Dim files As New List(Of MediaFile)()
        For Each job As ConvertJob In Items
            Select Case job.Format
                Case SyncAction.SynchronisedFileCopy, SyncAction.CopyFiles, SyncAction.MoveFiles
                    If job.Error Is Nothing Then
                        files.Add(job.Target)
                    End If
            End Select
        Next
        Return files
    End Function
End Class

Friend NotInheritable Class ItemOrderComparer
    Inherits Comparer(Of PlaylistFile)

    ''' <summary>
    ''' Files directly in AppState.AppHost.hxn sort after all others and, among themselves, by
    ''' display name. Other files compare by their path relative to that folder, both through
    ''' FileServices.yem. For example, x in the folder and y elsewhere gives 1, so x comes later.
    ''' </summary>
    Public Overrides Function Compare(ByVal x As PlaylistFile, ByVal y As PlaylistFile) As Integer
        Dim result As Integer
        If x.GetPath().GetDirectory() = AppState.AppHost.hxn Then
            If y.GetPath().GetDirectory() <> AppState.AppHost.hxn Then
                result = 1
            Else
                result = FileServices.yem(x.GetDisplayName(), y.GetDisplayName())
            End If
        ElseIf y.GetPath().GetDirectory() = AppState.AppHost.hxn Then
            result = -1
        Else
            result = FileServices.yem(CStr(x.GetPath().GetRelativeTo(AppState.AppHost.hxn)), CStr(y.GetPath().GetRelativeTo(AppState.AppHost.hxn)))
        End If
        Return result
    End Function
End Class
