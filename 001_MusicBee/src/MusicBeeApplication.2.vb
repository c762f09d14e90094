' Manages the application's secondary windows and handles single-instance startup. DialogWindows
' keeps one shared field per modeless window; each FormClosed handler clears its field, so the
' next open call builds a fresh window, and some open calls close the window instead when it is
' already showing. Modal dialogs are created inside Using blocks and act on their result once
' ShowDialog returns. The preferences window applies its changes through its ApplyChanges event,
' and when it closes it may start a one-shot timer that moves the library and restarts.
' Startup.Initialise claims a named mutex; a second process instead passes its arguments to the
' first instance's message window.
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend Class MusicBeeApplication

    Partial Friend Class DialogWindows

        Private Shared nowPlayingAssistant As NowPlayingAssistant
        Private Shared tagEditor As TagEditorWindow
        Private Shared tagInspector As TagInspectorDialog
        Private Shared lyricsWindow As LyricsWindow
        Private Shared equaliserWindow As EqualiserSettingsDialog
        Private Shared fileConverterWindow As FileConverterDialog
        Private Shared artworkDownloaderWindow As ArtworkDownloaderDialog
        Private Shared preferencesWindow As SystemConfigurationDialog
        Private Shared fileScannerWindow As FileScannerDialog
        Private Shared cdRipperWindow As CdRipperDialog
        Private Shared cdBurnerWindow As CdBurnerDialog
        Private Shared volumeAnalysisWindow As VolumeAnalysisDialog
        Private Shared fileOrganiserWindow As FileOrganiserDialog
        Private Shared autoNumberWindow As AutoNumberDialog
        Private Shared trackAutoTagWindow As TrackAutoTagger
        Private Shared libraryBackupWindow As LibraryBackupDialog
        Private Shared startDelayTimer As Timer

        ''' <summary>
        ''' Returns No when no tag editor exists; otherwise the editor decides whether to prompt and
        ''' save, and forceSave is passed through to it.
        ''' </summary>
        Public Shared Function SaveTagEditorFileIfDirty(forceSave As Boolean) As DialogResult
            If tagEditor Is Nothing Then Return DialogResult.No
            Return tagEditor.SaveWithPrompt(forceSave)
        End Function

        Private Shared Sub tagEditor_Closed(sender As Object, e As EventArgs)
            DisposeTagEditor()
        End Sub

        ''' <summary>
        ''' Both handlers are removed before Dispose, and the field is cleared afterwards so that
        ''' SaveTagEditorFileIfDirty returns No from then on.
        ''' </summary>
        Private Shared Sub DisposeTagEditor()
            If tagEditor IsNot Nothing Then
                RemoveHandler tagEditor.Closed, AddressOf tagEditor_Closed
                RemoveHandler tagEditor.Closing, AddressOf tagEditor_Closing
                tagEditor.Dispose()
                tagEditor = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Works as a toggle: a second call while the inspector exists disposes it and returns
        ''' without loading the new files.
        ''' </summary>
        Public Shared Sub OpenTagInspector(files As List(Of MediaFile))
            If tagInspector IsNot Nothing Then
                tagInspector.Dispose()
                tagInspector = Nothing
                Return
            End If
            tagInspector = New TagInspectorDialog()
            AddHandler tagInspector.FormClosed, AddressOf tagInspector_FormClosed
            ' A single file goes to the single-file Load overload. Any other count, including an
            ' empty list, goes to the list overload.
            If files.Count = 1 Then
                tagInspector.Load(files(0))
            Else
                tagInspector.Load(files)
            End If
            tagInspector.Show(ActiveWindow)
        End Sub

        Private Shared Sub tagInspector_FormClosed(sender As Object, e As FormClosedEventArgs)
            tagInspector = Nothing
        End Sub

        ''' <summary>
        ''' Passing no subscription opens the editor in create mode, titled "Create Subscription".
        ''' On OK, the podcasts panel is reloaded with the subscription that the panel returned when
        ''' it closed.
        ''' </summary>
        Public Shared Sub EditPodcastSubscription(Optional subscription As Subscription = Nothing)
            Using dialog As New SubscriptionEditor()
                dialog.Load(subscription)
                If dialog.ShowDialog(ActiveWindow) = DialogResult.OK Then
                    MusicBeeMain.ReloadPodcastsPanel(dialog.NewSubscription)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' The handler is attached only while the modal directory is open, so each
        ''' SubscriptionsChanged reloads the podcasts panel straight away, before the dialog
        ''' returns.
        ''' </summary>
        Public Shared Sub ShowPodcastDirectory()
            Using dialog As New PodcastsDirectoryDialog
                AddHandler dialog.SubscriptionsChanged, AddressOf podcastDirectory_SubscriptionsChanged
                dialog.ShowDialog(ActiveWindow)
                RemoveHandler dialog.SubscriptionsChanged, AddressOf podcastDirectory_SubscriptionsChanged
            End Using
        End Sub

        Private Shared Sub podcastDirectory_SubscriptionsChanged(sender As Object, subscription As Subscription)
            MusicBeeMain.ReloadPodcastsPanel(subscription)
        End Sub

        Public Shared Sub EditRadioStation(Optional station As MediaFile = Nothing)
            Using dialog As New RadioStationEditor()
                dialog.Load(station)
                dialog.ShowDialog(ActiveWindow)
            End Using
        End Sub

        Public Shared ReadOnly Property IsNowPlayingAssistantOpen As Boolean
            Get
                Return (nowPlayingAssistant IsNot Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Returns the assistant only while it exists and has focus; otherwise Nothing.
        ''' </summary>
        Public Shared ReadOnly Property NowPlayingAssistantFocusedWindow As MusicBeeParentWindow
            Get
                If nowPlayingAssistant IsNot Nothing AndAlso nowPlayingAssistant.Focused Then Return nowPlayingAssistant
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Acts as a toggle. The first call creates and shows the assistant. A call while it exists
        ''' closes it, and its FormClosed handler then clears the field.
        ''' </summary>
        Public Shared Sub OpenNowPlayingAssistant(initialContentType As ContentType, Optional closeHandler As MethodInvoker = Nothing)
            If Nothing Is nowPlayingAssistant Then
                nowPlayingAssistant = New NowPlayingAssistant(initialContentType, closeHandler)
                ' Kept above other windows when a full-screen application is running, so the
                ' assistant is not hidden behind it.
                nowPlayingAssistant.TopMost = Win32.IsFullScreenAppRunning
                AddHandler nowPlayingAssistant.FormClosed, AddressOf nowPlayingAssistant_FormClosed
                nowPlayingAssistant.Show()
                nowPlayingAssistant.Activate()
            Else
                nowPlayingAssistant.Close()
            End If
        End Sub

        ''' <summary>
        ''' Clearing the field here, not in OpenNowPlayingAssistant, covers every way the window can
        ''' close, including the user closing it.
        ''' </summary>
        Private Shared Sub nowPlayingAssistant_FormClosed(sender As Object, e As FormClosedEventArgs)
            RemoveHandler nowPlayingAssistant.FormClosed, AddressOf nowPlayingAssistant_FormClosed
            nowPlayingAssistant = Nothing
        End Sub

        Public Shared Sub OpenAutoShutdownConfiguration()
            Using dialog As New AutoShutdownDialog
                ' Copies the owner's TopMost so the modal dialog is not hidden behind a topmost
                ' parent window.
                dialog.TopMost = ActiveWindow.TopMost
                dialog.ShowDialog(ActiveWindow)
            End Using
            ' Runs whatever the dialog returned, so the shutdown status is refreshed even after
            ' Cancel.
            MusicBeeApplication.AutoShutdownHandler.ShowStatus()
        End Sub

        Public Shared Sub ToggleEqualiserWindow()
            If equaliserWindow IsNot Nothing Then
                equaliserWindow.Close()
                Return
            End If
            ' The parent is captured before the equaliser is created, so Owner and TopMost follow
            ' the window that was active when the call was made.
            Dim parent As Form = ActiveWindow
            equaliserWindow = New EqualiserSettingsDialog()
            AddHandler equaliserWindow.FormClosed, AddressOf equaliserWindow_FormClosed
            equaliserWindow.Owner = parent
            equaliserWindow.TopMost = (parent.TopMost OrElse Win32.IsFullScreenAppRunning)
            equaliserWindow.Show()
        End Sub

        Private Shared Sub equaliserWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            RemoveHandler equaliserWindow.FormClosed, AddressOf equaliserWindow_FormClosed
            equaliserWindow = Nothing
        End Sub

        Public Shared Sub SetLyricsEnlargedFont(enlarge As Boolean)
            If lyricsWindow IsNot Nothing Then lyricsWindow.SetLyricsEnlargedFont(enlarge)
        End Sub

        Public Shared ReadOnly Property IsLyricsWindowOpen As Boolean
            Get
                Return (lyricsWindow IsNot Nothing)
            End Get
        End Property

        ''' <summary>
        ''' The setting is flipped first and the window follows the new value: True shows the window
        ''' (reusing it if it exists), False closes it.
        ''' </summary>
        Public Shared Sub ToggleOpenFloatingLyrics()
            GuiSettings.ShowFloatingLyricsWindow = Not GuiSettings.ShowFloatingLyricsWindow
            If GuiSettings.ShowFloatingLyricsWindow Then
                If lyricsWindow Is Nothing Then
                    lyricsWindow = New LyricsWindow()
                    AddHandler lyricsWindow.FormClosed, AddressOf lyricsWindow_FormClosed
                End If
                lyricsWindow.TopMost = ActiveWindow.TopMost
                lyricsWindow.Show(ActiveWindow)
            Else
                If lyricsWindow IsNot Nothing Then lyricsWindow.Close()
            End If
        End Sub

        Private Shared Sub lyricsWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            RemoveHandler lyricsWindow.FormClosed, AddressOf lyricsWindow_FormClosed
            lyricsWindow = Nothing
            ' Closing the window by any route resets the setting to False, so the next toggle
            ' reopens the window.
            GuiSettings.ShowFloatingLyricsWindow = False
        End Sub

        ''' <summary>
        ''' An existing preferences window is shown again instead of opening a second one.
        ''' </summary>
        Public Shared Sub OpenPreferencesDialog()
            If preferencesWindow IsNot Nothing Then
                preferencesWindow.Show()
                Return
            End If
            ' Opens offset from the active window by 100 and 10 DPI-scaled pixels. For example, at
            ' 150% scaling an active window at (200, 50) places the dialog at (350, 65).
            preferencesWindow = New SystemConfigurationDialog(New Point(ActiveWindow.Location.X + Display.DpiScaledPx(100), ActiveWindow.Location.Y + Display.DpiScaledPx(10)), -1, -1)
            AddHandler preferencesWindow.FormClosed, AddressOf preferencesWindow_FormClosed
            AddHandler preferencesWindow.ApplyChanges, AddressOf preferencesWindow_ApplyChanges
            preferencesWindow.Show(ActiveWindow)
        End Sub

        ''' <summary>
        ''' Runs each time the preferences dialog applies its changes. Each step runs only when the
        ''' dialog reports that its area changed, and the settings are saved after the tray,
        ''' playlists, configuration and panel updates.
        ''' </summary>
        Private Shared Sub preferencesWindow_ApplyChanges(sender As Object, e As EventArgs)
            Dim dialog As SystemConfigurationDialog = CType(sender, SystemConfigurationDialog)
            If dialog.IsIconChanged Then MusicBeeApplication.NotificationTray.SetIcon()
            MusicBeeApplication.NotificationTray.ShowNotifyIcon(GuiSettings.AlwaysShowTrayIcon)
            If dialog.IsPlaylistsReloadNeeded Then MusicBeeMain.UpdateNavigatorPlaylists()
            MusicBeeMain.UpdateConfiguration()
            If dialog.IsPanelLayoutChanged Then
                ' Painting is suspended while the panels are rebuilt. The Finally block resumes it
                ' even if the rebuild throws, so the main window is not left unpainted.
                Win32.SuspendPaint(MusicBeeApplication.MainWindow)
                Try
                    MusicBeeMain.OnPanelConfigurationChanged(False)
                Finally
                    Win32.ResumePaint(MusicBeeApplication.MainWindow, True)
                End Try
            End If
            If tagEditor IsNot Nothing Then tagEditor.RefreshConfiguration()
            UserConfiguration.SaveSettings()
            ' A full reload takes precedence: when files must be reloaded, the files-moved
            ' notification is skipped.
            If dialog.IsFilesReloadNeeded Then
                MusicBeeMain.OnNotifyContentInvalidated(New ContentLocation())
            ElseIf dialog.IsFilesMoved Then
                OnNotifyFilesMoved(False)
            End If
            ' Changed custom fields trigger a library rescan. RescanCompleted then redraws the
            ' grids when the rescan ends.
            If dialog.IsCustomFieldsChanged Then FileHelper.RescanLibrary(AddressOf RescanCompleted)
            ' The taskbar artwork reset runs only on Windows 7 or later.
            If EnvironmentSettings.OsVersion >= WindowsVersion.Win7 Then TaskBar.ResetArtworkSetting()
        End Sub

        Private Shared Sub RescanCompleted(sender As TaskManager.TaskThread, normalCompletion As Boolean)
            MusicBeeMain.OnNotifyRedrawGridPanels()
        End Sub

        ''' <summary>
        ''' A pending library move takes precedence over a requested restart. Both read the closing
        ''' window's properties, so the field is cleared only at the end.
        ''' </summary>
        Private Shared Sub preferencesWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            RemoveHandler preferencesWindow.FormClosed, AddressOf preferencesWindow_FormClosed
            If Not preferencesWindow.MoveLibraryTo.IsEmpty Then
                ' The move is scheduled only if closing is allowed. Otherwise the request is
                ' dropped.
                If MusicBeeApplication.Commands.IsCloseOk(True) Then
                    MusicBeeApplication.MainWindow.Cursor = Cursors.WaitCursor
                    MusicBeeMain.SetStatusActivityText(String.Format(Localisation.GetTranslation("Sys.msg.Movilibto", "Moving library to {0}..."), preferencesWindow.MoveLibraryTo.Name.ToString))
                    ' A Windows Forms timer ticks on the UI thread once this handler has returned,
                    ' so the wait cursor and status text can show before the move runs. The target
                    ' folder travels in the timer's Tag.
                    startDelayTimer = New Timer()
                    startDelayTimer.Tag = preferencesWindow.MoveLibraryTo
                    startDelayTimer.Interval = 100
                    AddHandler startDelayTimer.Tick, AddressOf startDelayTimer_Tick
                    startDelayTimer.Start()
                End If
            ElseIf preferencesWindow.IsRestartNeeded Then
                If MusicBeeApplication.Commands.IsCloseOk(False) Then MusicBeeApplication.Shutdown.RestartApplication()
            End If
            preferencesWindow = Nothing
        End Sub

        ''' <summary>
        ''' One-shot: the timer is disposed on its first tick so the move is not repeated.
        ''' </summary>
        Private Shared Sub startDelayTimer_Tick(sender As Object, e As EventArgs)
            Dim newPath As FolderLocation = CType(startDelayTimer.Tag, FolderLocation)
            startDelayTimer.Dispose()
            startDelayTimer = Nothing
            ' On success the status is cleared, the user is told, and the application restarts. On
            ' failure only the cursor is restored.
            If Library.MoveLibrary(newPath) Then
                MusicBeeMain.SetStatusSummaryText("")
                MusicBee.Controls.ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Main.msg.TlhbsmcO", "The library has been successfully moved - click OK to restart MusicBee"))
                MusicBeeApplication.Shutdown.RestartApplication()
            Else
                MusicBeeApplication.MainWindow.Cursor = Cursors.Default
            End If
        End Sub

        Public Shared Sub OpenHighlightingRulesEditor()
            Using dialog As New HighlightingRulesEditor(MusicBeeApplication.DefaultWindowLocation, True)
                If dialog.ShowDialog(ActiveWindow) = DialogResult.OK Then
                    MusicBeeMain.OnNotifyRedrawGridPanels()
                End If
            End Using
        End Sub

        ''' <summary>
        ''' The custom and virtual tags (Edit > Configure Fields). They are saved as the preferences
        ''' save them, and the library is rescanned when the custom tags' mappings changed.
        ''' </summary>
        Public Shared Sub OpenCustomTagEditor()
            ' The grids are redrawn after any OK, whether or not a rescan was started.
            Using dialog As New CustomTagEditor(MusicBeeApplication.DefaultWindowLocation)
                If dialog.ShowDialog(ActiveWindow) = DialogResult.OK Then
                    UserConfiguration.SaveSettings()
                    If dialog.IsCustomFieldsChanged Then FileHelper.RescanLibrary(AddressOf RescanCompleted)
                    MusicBeeMain.OnNotifyRedrawGridPanels()
                End If
            End Using
        End Sub

        ''' <summary>
        ''' The IsDisposed check covers a field that still refers to a disposed form. In that case a
        ''' new window is created instead of showing the old one.
        ''' </summary>
        Public Shared Sub OpenFileScanner()
            If fileScannerWindow IsNot Nothing AndAlso Not fileScannerWindow.IsDisposed Then
                fileScannerWindow.Show()
                Return
            End If
            fileScannerWindow = New FileScannerDialog()
            AddHandler fileScannerWindow.FormClosed, AddressOf fileScannerWindow_FormClosed
            fileScannerWindow.Show(ActiveWindow)
        End Sub

        Private Shared Sub fileScannerWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            fileScannerWindow = Nothing
        End Sub

        Public Shared Sub OpenCdRipper(Optional defaultDrive As CdStorage = Nothing)
            If cdRipperWindow IsNot Nothing AndAlso Not cdRipperWindow.IsDisposed Then
                cdRipperWindow.Show()
                Return
            End If
            cdRipperWindow = New CdRipperDialog()
            AddHandler cdRipperWindow.FormClosed, AddressOf cdRipperWindow_FormClosed
            cdRipperWindow.Load(defaultDrive)
            cdRipperWindow.Show(ActiveWindow)
        End Sub

        Private Shared Sub cdRipperWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            cdRipperWindow = Nothing
        End Sub

        Public Shared Sub OpenCdBurner()
            ' Disc burning is refused on Windows XP before any window is created.
            If EnvironmentSettings.OsVersion = WindowsVersion.XP Then
                MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.DbisnfXP", "Disc burning is not supported for XP"))
                Return
            End If
            If cdBurnerWindow IsNot Nothing AndAlso Not cdBurnerWindow.IsDisposed Then
                cdBurnerWindow.Show()
                Return
            End If
            cdBurnerWindow = New CdBurnerDialog()
            AddHandler cdBurnerWindow.FormClosed, AddressOf cdBurnerWindow_FormClosed
            cdBurnerWindow.Show(ActiveWindow)
        End Sub

        Private Shared Sub cdBurnerWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            cdBurnerWindow = Nothing
        End Sub

        ''' <summary>
        ''' An already open converter is only brought back. The files passed in are ignored in that
        ''' case.
        ''' </summary>
        Public Shared Sub OpenFileConverter(files As List(Of MediaFile))
            If fileConverterWindow IsNot Nothing AndAlso Not fileConverterWindow.IsDisposed Then
                fileConverterWindow.Show()
                Return
            End If
            fileConverterWindow = New FileConverterDialog
            fileConverterWindow.Load(files)
            fileConverterWindow.Show(ActiveWindow)
            AddHandler fileConverterWindow.FormClosed, AddressOf fileConverterWindow_FormClosed
        End Sub

        Private Shared Sub fileConverterWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            fileConverterWindow = Nothing
        End Sub

        Public Shared Sub OpenArtworkDownloader(files As List(Of MediaFile))
            If artworkDownloaderWindow IsNot Nothing AndAlso Not artworkDownloaderWindow.IsDisposed Then
                artworkDownloaderWindow.Show()
                Return
            End If
            artworkDownloaderWindow = New ArtworkDownloaderDialog
            artworkDownloaderWindow.Load(files, ArtworkDownloadCategory.None)
            artworkDownloaderWindow.Show(ActiveWindow)
            AddHandler artworkDownloaderWindow.FormClosed, AddressOf artworkDownloaderWindow_FormClosed
        End Sub

        ''' <summary>
        ''' Artwork is refreshed only if at least one image was saved. The category is read before
        ''' the field is cleared, because the field is the only reference used here.
        ''' </summary>
        Private Shared Sub artworkDownloaderWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            If artworkDownloaderWindow.TotalImagesSaved = 0 Then
                artworkDownloaderWindow = Nothing
            Else
                Dim category As ArtworkDownloadCategory = artworkDownloaderWindow.DownloadCategory
                artworkDownloaderWindow = Nothing
                MusicBeeMain.RefreshArtwork(category)
            End If
        End Sub

        Public Shared Sub OpenVolumeAnalysis(files As List(Of MediaFile), mode As VolumeAdjustmentMode)
            If volumeAnalysisWindow IsNot Nothing AndAlso Not volumeAnalysisWindow.IsDisposed Then
                volumeAnalysisWindow.Show()
                Return
            End If
            volumeAnalysisWindow = New VolumeAnalysisDialog
            volumeAnalysisWindow.Load(files, mode)
            volumeAnalysisWindow.Show(ActiveWindow)
            AddHandler volumeAnalysisWindow.FormClosed, AddressOf volumeAnalysisWindow_FormClosed
        End Sub

        Private Shared Sub volumeAnalysisWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            volumeAnalysisWindow = Nothing
        End Sub

        Public Shared Sub OpenFileOrganiser(files As List(Of MediaFile), copy As Boolean)
            If fileOrganiserWindow IsNot Nothing AndAlso Not fileOrganiserWindow.IsDisposed Then
                fileOrganiserWindow.Show()
                Return
            End If
            fileOrganiserWindow = New FileOrganiserDialog(New Point(Integer.MinValue, Integer.MinValue), FileOrganisationType.Manual)
            fileOrganiserWindow.Load(files, copy)
            fileOrganiserWindow.Show(ActiveWindow)
            AddHandler fileOrganiserWindow.FormClosed, AddressOf fileOrganiserWindow_FormClosed
        End Sub

        Private Shared Sub fileOrganiserWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            fileOrganiserWindow = Nothing
        End Sub

        ''' <summary>
        ''' On OK, a files-removed notification is raised with an empty content location.
        ''' </summary>
        Public Shared Sub OpenDuplicatesManager(files As List(Of MediaFile))
            Using dialog As New DuplicatesManagerDialog()
                dialog.Load(files)
                If dialog.ShowDialog(ActiveWindow) = DialogResult.OK Then
                    MusicBeeMain.OnNotifyFilesRemoved(New ContentLocation(), Nothing, True)
                End If
            End Using
        End Sub

        Public Shared Sub OpenAutoNumberManager(files As List(Of MediaFile))
            If autoNumberWindow IsNot Nothing AndAlso Not autoNumberWindow.IsDisposed Then
                autoNumberWindow.Show()
                Return
            End If
            autoNumberWindow = New AutoNumberDialog
            autoNumberWindow.Load(files)
            autoNumberWindow.Show(ActiveWindow)
            AddHandler autoNumberWindow.FormClosed, AddressOf autoNumberWindow_FormClosed
        End Sub

        Private Shared Sub autoNumberWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            autoNumberWindow = Nothing
        End Sub

        ''' <summary>
        ''' Album mode opens a new modal tagger on every call. Every other mode shares one modeless
        ''' TrackAutoTagger, and while that window is open a call only shows it again, ignoring the
        ''' new mode and files.
        ''' </summary>
        Public Shared Sub OpenAutoTagger(files As List(Of MediaFile), mode As AutoTagMode)
            If mode = AutoTagMode.Album Then
                Using dialog As New AlbumAutoTagger()
                    dialog.Load(files)
                    dialog.ShowDialog(ActiveWindow)
                End Using
            Else
                If trackAutoTagWindow IsNot Nothing AndAlso Not trackAutoTagWindow.IsDisposed Then
                    trackAutoTagWindow.Show()
                    Return
                End If
                trackAutoTagWindow = New TrackAutoTagger(MusicBeeApplication.DefaultWindowLocation, mode)
                trackAutoTagWindow.Load(files)
                AddHandler trackAutoTagWindow.FormClosed, AddressOf trackAutoTagWindow_FormClosed
                trackAutoTagWindow.Show(ActiveWindow)
            End If
        End Sub

        Private Shared Sub trackAutoTagWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            trackAutoTagWindow = Nothing
        End Sub

        Public Shared Sub OpenTagSearchAndReplace(files As List(Of MediaFile))
            Using dialog As New TagSearchAndReplaceDialog()
                dialog.Load(files)
                dialog.ShowDialog(ActiveWindow)
            End Using
        End Sub

        Public Shared Sub OpenLibraryBackupDialog()
            If libraryBackupWindow IsNot Nothing AndAlso Not libraryBackupWindow.IsDisposed Then
                libraryBackupWindow.Show()
                Return
            End If
            libraryBackupWindow = New LibraryBackupDialog()
            libraryBackupWindow.Show(ActiveWindow)
            AddHandler libraryBackupWindow.FormClosed, AddressOf libraryBackupWindow_FormClosed
        End Sub

        Private Shared Sub libraryBackupWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
            libraryBackupWindow = Nothing
        End Sub

        Public Shared Sub OpenMusicFileSelector()
            Using dialog As New OpenMusicFileDialog()
                dialog.TopMost = ActiveWindow.TopMost
                If dialog.ShowDialog(ActiveWindow) <> DialogResult.OK Then Return
                ' Playback starts on a background task so the UI thread is not blocked. Exceptions
                ' are caught inside the task and reported, because nothing observes the task
                ' itself.
                Task.Factory.StartNew(
                    Sub()
                        Try
                            PlayManager.PlayFilesNow({FileManager.GetFile(dialog.Url)}, New ContentLocation())
                        Catch ex As Exception
                            ErrorHandler.ReportError(ex, Nothing)
                        End Try
                    End Sub)
            End Using
        End Sub

        ''' <summary>
        ''' Only the first file is used, so the list must not be empty. When no primary picture is
        ''' found, nothing is shown. The album tag is passed to the viewer with the picture.
        ''' </summary>
        Public Shared Sub ShowSelectedArtwork(files As List(Of MediaFile))
            Dim mf As MediaFile = files(0)
            Dim pic As Picture = AlbumArtworkManager.FindPrimaryPicture(mf, False)
            If pic Is Nothing Then Return
            MusicBee.Controls.PictureViewer.ShowPicture(ActiveWindow, pic, mf(TagCode.Album))
        End Sub

        ''' <summary>
        ''' A modal host form for SubscriptionEditorPanel. The panel's closing event sets the dialog
        ''' result and hands back the subscription.
        ''' </summary>
        Private NotInheritable Class SubscriptionEditor
            Inherits MusicBee.Controls.Form

            Private ReadOnly mainPanel As New SubscriptionEditorPanel()
            Public NewSubscription As Subscription

            Public Sub New()
                ' The client area is sized to fit the panel, and the panel is placed at the
                ' location that SetClientSize returns.
                mainPanel.Location = SetClientSize(mainPanel.Size)
                Controls.Add(mainPanel)
                SetBoundedLocation(Me, MusicBeeApplication.DefaultWindowLocation, True)
                AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
            End Sub

            Public Shadows Sub Load(subscription As Subscription)
                If subscription Is Nothing Then
                    Me.Text = Localisation.GetTranslation("Sub.msg.CrSu", "Create Subscription")
                Else
                    Me.Text = subscription.Name
                End If
                mainPanel.Load(subscription)
            End Sub

            Protected Overrides Sub OnShown(e As EventArgs)
                mainPanel.CompleteInitialisation(Me)
            End Sub

            ''' <summary>
            ''' Setting DialogResult on a modal form closes it, so the panel ends the dialog through
            ''' this handler.
            ''' </summary>
            Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
                DialogResult = result
                NewSubscription = CType(state, Subscription)
            End Sub

        End Class

        ''' <summary>
        ''' A modal host form for RadioStationEditorPanel that remembers its position between
        ''' openings under the "Rdo.Bounds" dialog setting.
        ''' </summary>
        Private NotInheritable Class RadioStationEditor
            Inherits MusicBee.Controls.Form

            Private ReadOnly mainPanel As New RadioStationEditorPanel()

            Public Sub New()
                mainPanel.Location = SetClientSize(mainPanel.Size)
                Controls.Add(mainPanel)
                Dim bounds As Rectangle = Settings.DialogStateSettings.GetValue(Of Rectangle)("Rdo.Bounds")
                ' The first opening has no saved bounds, so the rectangle is empty and the default
                ' window location is used.
                SetBoundedLocation(Me, If(bounds.IsEmpty, MusicBeeApplication.DefaultWindowLocation, bounds.Location), True)
                AddHandler mainPanel.PanelClosing, AddressOf mainPanel_PanelClosing
            End Sub

            ''' <summary>
            ''' Only closes started by the user, while the application is not locked, ask the panel
            ''' to confirm. Cancel keeps the form open, No closes it with a Cancel result, and any
            ''' other answer becomes the dialog result unchanged.
            ''' </summary>
            Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
                If e.CloseReason = CloseReason.UserClosing AndAlso Not EnvironmentSettings.ApplicationLocked Then
                    DialogResult = mainPanel.ConfirmClose()
                    If DialogResult = DialogResult.Cancel Then
                        e.Cancel = True
                    ElseIf DialogResult = DialogResult.No Then
                        DialogResult = DialogResult.Cancel
                    End If
                End If
            End Sub

            Public Shadows Sub Load(station As MediaFile)
                If station IsNot Nothing Then
                    Me.Text = station(TagCode.Title)
                Else
                    Me.Text = Localisation.GetTranslation("RSE.frm.EE8DC1AF", "Add Radio Station")
                End If
                mainPanel.Load(station)
            End Sub

            Protected Overrides Sub OnLocationChanged(e As EventArgs)
                ' The handle check skips location changes made during construction. Minimized
                ' windows are skipped because Windows moves them off-screen, and that position
                ' would otherwise be saved.
                If IsHandleCreated AndAlso WindowState <> FormWindowState.Minimized Then
                    Settings.DialogStateSettings.SetValue(Of Rectangle)("Rdo.Bounds", MyBase.Bounds)
                End If
            End Sub

            Protected Overrides Sub OnShown(e As EventArgs)
                mainPanel.CompleteInitialisation(Me)
            End Sub

            Private Sub mainPanel_PanelClosing(result As DialogResult, state As Object)
                DialogResult = result
            End Sub

        End Class

    End Class

    Partial Friend Class Startup

        ''' <summary>
        ''' StartTime is the tick count of the local clock, taken when Startup's shared fields are
        ''' first initialised.
        ''' </summary>
        Public Shared LibraryStatus As LibraryInitialiseStatus
        Public Shared ReadOnly StartTime As Long = Now.Ticks
        Public Shared LibraryScanNewFolders As List(Of FolderLocation) = Nothing
        Public Shared IsRestart As Boolean = False
        Private Shared ReadOnly delayedStartupUrls As New List(Of Url)()
        Private Shared delayedStartupTimer As Threading.Timer = Nothing
        Private Shared startupArgs() As String
        Private Shared startupMutex As Threading.Mutex
        Private Const musicBeeClassId As String = "MusicBee Class"
        Private Const musicBeeMessageId As Integer = 21760
        Private Declare Unicode Function FindWindowEx Lib "user32.dll" (parentHandle As IntPtr, childAfter As IntPtr,
                                                                        lclassName As String, windowTitle As String) As IntPtr
        Private Shared messageHandler As InterProcessMessagingWindow
        Private Shared delayedStartupAction As PlayAction

        Public Shared Function Initialise(args() As String) As Boolean
            ' Only the single exact argument "/Restart" (case-sensitive) marks a restart. The
            ' process pauses 1800 ms before the mutex check below.
            If args.Length = 1 AndAlso String.Compare(args(0), "/Restart", StringComparison.Ordinal) = 0 Then
                Threading.Thread.Sleep(1800)
                IsRestart = True
            End If
            ' Colons and backslashes in the startup path become dashes, because a backslash in a
            ' mutex name is read as a namespace separator. For example, C:\Apps\MusicBee becomes
            ' C--Apps-MusicBee after the prefix.
            Dim mutexId As String = "fa2132dac84b" & EnvironmentSettings.StartupPath.Replace(":"c, "-"c).Replace("\"c, "-"c)
            ' Keeps the mutex name within 255 characters. For example, a 300-character name is cut
            ' to its first 255.
            If mutexId.Length > 255 Then mutexId = mutexId.Substring(0, 255)
            startupMutex = New Threading.Mutex(True, mutexId)
            ' A Mutex is re-entrant for the thread that owns it, so a zero-timeout wait succeeds
            ' whenever initial ownership was granted or the mutex was free. It fails at once if
            ' another process holds the mutex.
            If startupMutex.WaitOne(TimeSpan.Zero, True) Then
                startupArgs = args
                messageHandler = New InterProcessMessagingWindow(musicBeeClassId)
                Return True
            Else
                ' A second instance started with arguments polls for the first instance's message
                ' window up to 50 times, 20 ms apart, which is about one second in total. It gives
                ' up silently if the window never appears.
                If args.Length > 0 Then
                    Dim attempt As Integer = 1
                    Do
                        Dim hWnd As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, musicBeeClassId, Nothing)
                        If hWnd <> IntPtr.Zero Then
                            ' The arguments are joined with "|" into one string. For example,
                            ' {"a.mp3", "b.mp3"} is sent as "a.mp3|b.mp3".
                            Dim arg As String = args(0)
                            For i As Integer = 1 To args.Length - 1
                                arg &= "|" & args(i)
                            Next
                            Win32.SendCopyDataMessage(hWnd, musicBeeMessageId, arg)
                            Exit Do
                        End If
                        Threading.Thread.Sleep(20)
                        attempt += 1
                    Loop While attempt <= 50
                End If
                ' False tells the caller that this process is not the primary instance, whether or
                ' not the arguments were delivered.
                Return False
            End If
        End Function

        ''' <summary>
        ''' Clears the shared player window references, then disposes the mutex and the message
        ''' window. Any exception from that disposal is ignored.
        ''' </summary>
        Public Shared Sub Dispose()
            MainWindow = Nothing
            CompactPlayer = Nothing
            MiniPlayer = Nothing
            Try
                startupMutex.Dispose()
                messageHandler.Dispose()
            Catch
            End Try
        End Sub

    End Class

End Class
