' Holds the process entry point and the application's shared state. Main installs exception
' handlers, loads settings and Configuration.xml, picks or remaps the library, opens it and runs
' the main window. The other members switch between the main window, compact player and mini
' player, marshal calls onto the GUI thread and pass file-change notifications to whichever
' windows exist. State goes from Loading to Startup before the message loop starts, and to
' Shutdown on an unhandled exception; from then on the Invoke helpers do nothing. The
' CompactPlayer and MiniPlayer fields are set when those windows are created and cleared by their
' FormClosed handlers, so callers test them for Nothing.
Imports System.Threading
Imports System.IO
Imports MusicBee.Media
Imports MusicBee.Settings

Partial Friend Class MusicBeeApplication

    Public Shared State As ApplicationState = ApplicationState.Loading
    Public Shared MainWindow As MusicBeeMain
    Public Shared CompactPlayer As MusicBeeMain.CompactPlayer
    Public Shared MiniPlayer As MiniPlayer
    Public Shared DefaultWindowLocation As Point
    Public Shared LastPictureFadeStartTime As Long
    Public Shared StorageManagerInitialised As Boolean = False
    Public Shared FocusedControlOverride As Win32Control = Nothing
    Public Shared DragSourcePanel As Control
    Public Shared StartupInitialised As Boolean = False
    Private Shared ReadOnly pendingStartupArgs As New List(Of IList(Of String))
    Public Shared GuiThreadId As Integer
    Public Shared ReadOnly StartupReady As New ManualResetEvent(False)
    Public Shared ReadOnly PlayerReady As New ManualResetEvent(False)
    Public Shared ReadOnly DisplayReady As New ManualResetEvent(False)
    Public Shared ReadOnly StorageLoaded As New ManualResetEvent(False)
    Private Shared isCloseStarted As Boolean = False
    Private Shared splashScreen As MusicBeeSplashScreen

    <STAThread>
    Shared Sub Main(args As String())
        ' The thread id is recorded first, so Invoke and InvokeOnStartupReady can tell GUI-thread
        ' callers apart. A False from Startup.Initialise ends the process before any handler is
        ' installed, and before the Try whose Finally calls Startup.Dispose.
        GuiThreadId = Thread.CurrentThread.ManagedThreadId
        If Not Startup.Initialise(args) Then
            Return
        End If

        AddHandler Application.ThreadException, AddressOf UnhandledGuiExceptionHandler
        ' CatchException sends UI-thread exceptions to the ThreadException handler rather than the
        ' AppDomain handler. WinForms accepts this call only before any window exists.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        AddHandler TaskScheduler.UnobservedTaskException, AddressOf UnobservedTaskException

        Try
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            ' Every Return inside this Try still runs the Finally, so Startup.Dispose is called on
            ' each of these early exits.
            If Not Settings.UserConfiguration.LoadSettings() Then
                Return
            End If

            If EnvironmentSettings.OsVersion = WindowsVersion.XP Then
                MessageBox.Show("MusicBee3 does not support Windows XP." & Environment.NewLine & Environment.NewLine & "The last version that supports Windows XP is MusicBee 2.5", "MusicBee")
                Return
            End If

            LoadConfigurationSettings()
            ' There are 25 virtual fields but only 16 custom fields, so i runs 0 to 24 and the
            ' custom titles stop at i = 15.
            For i As Integer = 0 To 24
                If i < 16 Then Fields.SetCustomFieldDisplayTitle(i, TaggingSettings.MetaData.CustomTagName(i))
                Fields.SetVirtualFieldDisplayTitle(i, TaggingSettings.MetaData.VirtualTagId(i))
            Next

            CurrentTheme.Initialise()

            ' An icon is loaded before the library selector and splash screen appear when a custom
            ' path is set or the theme names a different default icon.
            If Not EnvironmentConfiguration.IconPath.IsEmpty OrElse (String.Compare(CurrentTheme.Settings.DefaultIconName, "MusicBee", StringComparison.OrdinalIgnoreCase) <> 0) Then SetIcon(EnvironmentConfiguration.IconPath, False)
            Fonts.Initialise()
            Display.InitialiseMetrics()
            Net.ConnectionManager.UseProxy = EnvironmentConfiguration.Internet.UseProxy
            Net.ConnectionManager.Proxy = EnvironmentConfiguration.Internet.Proxy

            Dim libraryPath As Url = FileLocation.BuildUrl(EnvironmentConfiguration.StartupLibraryPath, "MusicBeeLibrary.mbl")
            Dim backupLibraryPath As Url = libraryPath
            ' The backup is the same library path with only its extension changed to .bak. A
            ' library counts as present if either file exists.
            backupLibraryPath.FilenameExtension = ".bak"

            ' With no configured library folder, a default is chosen: a Library folder under the
            ' startup path in portable mode, else a MusicBee folder under My Music. Otherwise the
            ' selector is shown when prompting is on and no arguments were passed, when Shift is
            ' held, or when neither library file exists.
            If EnvironmentConfiguration.StartupLibraryPath.IsEmpty Then
                EnvironmentConfiguration.StartupLibraryPath = (If(EnvironmentSettings.PortableMode, FolderLocation.BuildPath(EnvironmentSettings.StartupPath, "Library"), FolderLocation.BuildPath(FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic), "MusicBee")))
            ElseIf (EnvironmentConfiguration.PromptLibrarySelection AndAlso args.Length = 0) OrElse
                (Control.ModifierKeys And Keys.Shift) = Keys.Shift OrElse
                Not (Win32.NativeIO.File.Exists(libraryPath) OrElse Win32.NativeIO.File.Exists(backupLibraryPath)) Then

                ' Cancelling or failing library selection ends startup.
                If Not SelectLibrary() Then Return
            End If

            If GuiSettings.ShowSplashScreen Then
                splashScreen = New MusicBeeSplashScreen()
                splashScreen.Show()
            End If

            ' The same condition as before is applied again after library selection. With refresh
            ' False, SetIcon still skips a file named MusicBee.ico.
            If (String.Compare(CurrentTheme.Settings.DefaultIconName, "MusicBee", StringComparison.OrdinalIgnoreCase) <> 0) OrElse Not EnvironmentConfiguration.IconPath.IsEmpty Then SetIcon(EnvironmentConfiguration.IconPath, False)

            Startup.LibraryStatus = Library.OpenLibrary(EnvironmentConfiguration.StartupLibraryPath)

            Media.File.Tagging.CustomTags.RemoveUpgradedCustomTags()

            ' This is a one-time rebuild: the flag is cleared before the loop, and only files in a
            ' library get sort mappings before they are saved.
            If EnvironmentSettings.InitialiseCustomSortMapping Then
                EnvironmentSettings.InitialiseCustomSortMapping = False
                For Each mediaFile As MediaFile In FileManager.GetCachedFiles()
                    If mediaFile.IsInAnyLibrary Then MediaFileComparer.UpdateSortMapping(mediaFile, False, Nothing)
                Next

                GuiSettings.Sort.SaveCustomSortMapping()
            End If

            ' Reached when the library was opened from a folder other than the one it records and
            ' no remap has been done. The splash screen is closed before the modal remap dialog
            ' appears.
            If Library.OriginalPath <> EnvironmentConfiguration.StartupLibraryPath AndAlso Not Library.OriginalPathRemapped Then
                CloseSplashScreen()
                RemapLibraryFolders()
            End If

            ' Lets these window messages reach this process from lower-integrity processes,
            ' which UIPI would otherwise block; 1 adds them to the filter.
            Win32.ChangeWindowMessageFilter(Win32.WM_USER, 1UI)
            Win32.ChangeWindowMessageFilter(Win32.WM_COPYDATA, 1UI)

            Media.File.SetOverrides(FileConversionSettings.ConverterOverrides)

            ' Loaded: the main window starts up, until it is displayed.
            State = ApplicationState.Startup
            ' Application.Run returns when this main form closes. ThreadExit then fires and may
            ' shut the machine down.
            Dim context As New ApplicationContext() With {.MainForm = New MusicBeeMain()}
            AddHandler context.ThreadExit, AddressOf OnThreadExit

            Application.Run(context)
        Catch ex As Exception
            CloseSplashScreen()
            ' If lib1770.dll is absent from the startup folder, the failure is treated as an
            ' incomplete install: it is logged and a fixed message is shown in place of the normal
            ' error report.
            If Not Win32.NativeIO.File.Exists(FileLocation.BuildUrl(EnvironmentSettings.StartupPath, "lib1770.dll")) Then
                ErrorHandler.LogError(ex)
                MessageBox.Show("Unable to start MusicBee due to missing files. If you have installed a patch version, you need to unzip the patch zip file to a writeable folder and then copy the unzipped files, replacing the ones where MusicBee is installed.", "MusicBee Startup Error")
            Else
                ErrorHandler.ReportError(ex, Nothing)
            End If
        Finally
            Startup.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads Configuration.xml from the startup folder in one forward pass and dispatches each
    ''' element by its Id. SupportedFiles and CustomTags hand the reader over so their own loaders
    ''' can consume nested content. Elements with an empty or missing Name are skipped, and unknown
    ''' Ids are ignored.
    ''' </summary>
    Private Shared Sub LoadConfigurationSettings()
        Dim moods As New List(Of String)
        Dim occasions As New List(Of String)

        Using configurationStream As FileStream = Win32.NativeIO.File.OpenReadStream(FileLocation.BuildUrl(EnvironmentSettings.StartupPath, "Configuration.xml"), FileShare.Read, FileOptions.SequentialScan, False)
            Dim reader As New XmlStreamReader(configurationStream)

            While Not reader.EndOfStream
                Dim element As XmlElement = reader.GetNextElement

                Select Case element.Id
                    Case "SupportedFiles"
                        Media.File.LoadSupportedCodecs(reader)
                    Case "Genre"
                        Dim value = element("Name")
                        ' A genre is stored even when its Category attribute is missing.
                        If Not String.IsNullOrEmpty(value) Then EnvironmentSettings.DefaultGenreCategoryMapping.Add(New KeyValuePair(Of String, String)(value, element("Category")))
                    Case "Mood"
                        Dim value = element("Name")
                        If Not String.IsNullOrEmpty(value) Then moods.Add(value)
                    Case "Occasion"
                        Dim value = element("Name")
                        If Not String.IsNullOrEmpty(value) Then occasions.Add(value)
                    Case "CustomTags"
                        Media.File.Tagging.CustomTags.LoadTags(reader)
                    Case "Instruments"
                        EnvironmentSettings.Instruments = element.Value
                End Select
            End While

            ' Moods and occasions are gathered first, and each list is set once at the end in file
            ' order.
            Media.ReferenceData.SetList(TagCode.Mood, moods.ToArray())
            Media.ReferenceData.SetList(TagCode.Occasion, occasions.ToArray())
        End Using
    End Sub

    Public Shared Sub BringSplashScreenToFront()
        If splashScreen IsNot Nothing Then splashScreen.BringToFront()
    End Sub

    Public Shared Sub CloseSplashScreen()
        If splashScreen IsNot Nothing Then
            splashScreen.Dispose()
            splashScreen = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the dialog is not cancelled; the chosen path then becomes the startup
    ''' library path. For a new library, the folders to scan are handed to Startup. Any exception
    ''' shows an error and returns False, which makes Main stop.
    ''' </summary>
    Private Shared Function SelectLibrary() As Boolean
        Try
            Using librarySelector As New LibrarySelectorDialog()
                If librarySelector.ShowDialog() <> DialogResult.Cancel Then
                    Dim config As LibraryConfigurationParameters = librarySelector.LibraryConfiguration

                    EnvironmentConfiguration.StartupLibraryPath = config.LibraryPath
                    If config.CreateNew Then
                        Startup.LibraryScanNewFolders = config.ScanFolderPaths
                    End If

                    Return True
                End If
            End Using

        Catch ex As UnauthorizedAccessException
            Controls.ConfirmationDialog.ShowError(String.Format(Localisation.GetTranslation("Main.msg.Yanataf", "You are not authorised to access folder: {0}"), EnvironmentConfiguration.StartupLibraryPath.ToString()))
        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        End Try

        Return False
    End Function

    Private Shared Sub RemapLibraryFolders()
        Try
            Using remapDialog As New RemapMusicFoldersDialog()
                ' The dialog is shown only when there are source folders to remap. Either way, the
                ' original path is then updated.
                If remapDialog.SourceFolders.Count > 0 Then
                    remapDialog.Activate()
                    remapDialog.ShowDialog()
                End If
            End Using
            ' Updated or skipped, the folder the library was opened from is its original one from now on.
            Library.OriginalPath = EnvironmentConfiguration.StartupLibraryPath

        Catch ex As Exception
            ErrorHandler.ReportError(ex, Nothing)
        End Try

        ' This is set even after an error, so the library's file status is rescanned.
        Library.ForceStatusRescan = True
    End Sub

    Private Shared Sub OnThreadExit(sender As Object, e As EventArgs)
        If EnvironmentConfiguration.AutoShutdown.Triggered Then Win32.ShutdownMachine(False)
    End Sub

    Private Shared Sub UnhandledGuiExceptionHandler(sender As Object, e As Threading.ThreadExceptionEventArgs)

        ' A locked sound device gets its own message, which tells the user to restart, instead of
        ' the generic error report.
        If TypeOf e.Exception Is PlayStopException Then
            Controls.ConfirmationDialog.ShowError("The sound output device has locked up and playback cannot continue. You will need to restart MusicBee.")
            Return
        End If

        ErrorHandler.ReportError(e.Exception, Nothing)
    End Sub

    Private Shared Sub UnhandledExceptionHandler(sender As Object, e As UnhandledExceptionEventArgs)
        Try
            ' Shutdown is set first, so every later Invoke call returns without touching the
            ' windows.
            State = ApplicationState.Shutdown

            Try
                ' A failure while closing scrobbling is swallowed, so the exception report below
                ' still runs.
                PlayManager.Scrobbling.Close()
            Catch
            End Try

            Dim ex As Exception = TryCast(e.ExceptionObject, Exception)

            If ex Is Nothing Then
                Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.Aueho", "An unhandled exception has occured"))
            Else
                ErrorHandler.ReportError(ex, Nothing)
            End If

            Startup.Dispose()

        Finally
            ' In Finally, the process always exits, even if reporting or disposal throws.
            Environment.Exit(Environment.ExitCode)
        End Try
    End Sub

    Private Shared Sub UnobservedTaskException(sender As Object, e As UnobservedTaskExceptionEventArgs)
        ' The exception is marked observed so the runtime does not escalate it; it is only logged.
        e.SetObserved()
        ErrorHandler.LogError(e.Exception)
    End Sub

    ''' <summary>
    ''' Runs the delegate synchronously. On the GUI thread, or when MainWindow needs no marshalling,
    ''' it is called directly; otherwise MainWindow.Invoke blocks the caller until the GUI thread
    ''' has run it. Once State reaches Shutdown, calls are dropped.
    ''' </summary>
    Public Shared Sub Invoke(method As MethodInvoker)
        If State >= ApplicationState.Shutdown Then Return
        If Thread.CurrentThread.ManagedThreadId = GuiThreadId Then
            method.Invoke()
        ElseIf Not MainWindow.InvokeRequired Then
            method.Invoke()
        Else
            MainWindow.Invoke(method)
        End If
    End Sub

    Public Shared Sub InvokeOnStartupReady(method As MethodInvoker)
        ' Only non-GUI threads wait for StartupReady; waiting on the GUI thread would stall its
        ' message loop.
        If Thread.CurrentThread.ManagedThreadId <> GuiThreadId Then StartupReady.WaitOne()
        Invoke(method)
    End Sub

    ''' <summary>
    ''' Unlike the overload above, this one has no GUI-thread-id check and goes straight to
    ''' MainWindow.InvokeRequired. It returns the delegate's result, or Nothing once shutdown has
    ''' begun.
    ''' </summary>
    Public Shared Function Invoke(method As [Delegate], ParamArray args() As Object) As Object
        If State >= ApplicationState.Shutdown Then Return Nothing
        If Not MainWindow.InvokeRequired Then
            Return method.DynamicInvoke(args)
        Else
            Return MainWindow.Invoke(method, args)
        End If
    End Function

    Public Shared Function InvokeRequired() As Boolean
        Return MainWindow.InvokeRequired
    End Function

    Private Shared moduleHandle As IntPtr
    ''' <summary>
    ''' The handle is cached after the first lookup by the main module's name. A zero result is not
    ''' cached, so the lookup is tried again on the next call.
    ''' </summary>
    Public Shared Function GetModuleHandle() As IntPtr
        If moduleHandle = IntPtr.Zero Then
            Using currentProcess As Process = Process.GetCurrentProcess()
                Using mainModule As ProcessModule = currentProcess.MainModule
                    moduleHandle = GetModuleHandle(mainModule.ModuleName)
                End Using
            End Using
        End If
        Return moduleHandle
    End Function
    <Runtime.InteropServices.DllImportAttribute("kernel32.dll", EntryPoint:="GetModuleHandle"), Security.SuppressUnmanagedCodeSecurityAttribute()>
    Private Shared Function GetModuleHandle(lpModuleName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Whichever player is open takes priority: compact player first, then mini player, else the
    ''' main window.
    ''' </summary>
    Public Shared ReadOnly Property ActiveWindow As Form
        Get
            If CompactPlayer IsNot Nothing Then Return CompactPlayer
            If MiniPlayer IsNot Nothing Then Return MiniPlayer
            Return MainWindow
        End Get
    End Property

    ''' <summary>
    ''' An empty path or the theme's default icon is stored as an empty IconPath, so only a custom
    ''' path is saved. For example, Skins\&lt;DefaultIconName&gt;.ico clears IconPath and, unless
    ''' refresh is set, is not loaded when its file name is MusicBee.ico. The previous gallery icons
    ''' are captured, replaced, applied to the main window and only then disposed. Any failure
    ''' clears IconPath.
    ''' </summary>
    Public Shared Sub SetIcon(path As Url, refresh As Boolean) 'Refresh means that start up is already complete and icon must be reloaded 
        Dim defaultIconPath As Url = FileLocation.BuildUrl(EnvironmentSettings.StartupPath, "Skins", CurrentTheme.Settings.DefaultIconName & ".ico")
        If path.IsEmpty Then
            path = defaultIconPath
            EnvironmentConfiguration.IconPath = Url.Empty
        ElseIf path = defaultIconPath Then
            EnvironmentConfiguration.IconPath = Url.Empty
        Else
            EnvironmentConfiguration.IconPath = path
        End If
        If refresh OrElse (String.Compare(path.Filename, "MusicBee.ico", StringComparison.OrdinalIgnoreCase) <> 0) Then
            Try
                Dim smallIconHandle As Icon = ImageGallery.ApplicationIconLarge
                Dim largeIconHandle As Icon = ImageGallery.ApplicationIconSmall
                Dim iconHandle As Bitmap = ImageGallery.ApplicationIconImage
                Dim newIcon As New Icon(CStr(path))
                ImageGallery.ApplicationIconLarge = newIcon
                ImageGallery.ApplicationIconSmall = New Icon(newIcon, New Size(Display.IconSize, Display.IconSize))
                ImageGallery.ApplicationIconImage = ImagingHelper.GetBitmap(ImageGallery.ApplicationIconSmall, New Size(Display.IconSize, Display.IconSize))
                If MainWindow IsNot Nothing Then
                    MainWindow.Icon = newIcon
                    MainWindow.RefreshIconAndText()
                End If
                iconHandle.Dispose()
                largeIconHandle.Dispose()
                smallIconHandle.Dispose()
            Catch
                EnvironmentConfiguration.IconPath = Url.Empty
            End Try
        End If
    End Sub

    Public Shared Sub SetTaskbarTitle(file As MediaFile)
        ' The taskbar text is built from the custom title format when it has rules. With no rules
        ' it uses artist and title, except that a stream with no artist shows its title alone.
        If Not GuiSettings.CustomTitleBarEnabled OrElse file Is Nothing Then
            MainWindow.SetTaskBarText("MusicBee")
        ElseIf GuiSettings.CustomTitleBarFormat.Rules.Length = 0 Then
            If file.IsContinuousStream AndAlso Not file.TagHasValue(TagCode.Artist) Then
                MainWindow.SetTaskBarText(file(TagCode.Title) & " - MusicBee")
            Else
                MainWindow.SetTaskBarText(file(TagCode.ArtistAndTitle) & " - MusicBee")
            End If
        Else
            MainWindow.SetTaskBarText(GuiSettings.CustomTitleBarFormat.GetFormatedValue(file, True) & " - MusicBee")
        End If
        ' The compact and mini players copy the main window's text, so all windows show the same
        ' title.
        If CompactPlayer IsNot Nothing Then CompactPlayer.SetTaskBarText(MainWindow.Text)
        If MiniPlayer IsNot Nothing Then MiniPlayer.Text = MainWindow.Text
        NotificationTray.SetNotifyIconText(file)
    End Sub

    Public Shared Sub RestoreMainWindow()
        If Not GuiSettings.AlwaysShowTrayIcon Then NotificationTray.ShowNotifyIcon(False)
        Try
            ' When a compact player is open, it is shown instead, and the main window stays
            ' hidden. A mini player is closed. Errors from windows being torn down are ignored.
            If CompactPlayer IsNot Nothing AndAlso Not CompactPlayer.Disposing Then
                CompactPlayer.Visible = True
                CompactPlayer.WindowState = FormWindowState.Normal
                Return
            ElseIf MiniPlayer IsNot Nothing AndAlso Not MiniPlayer.Disposing Then
                MiniPlayer.Close()
                TaskBar.RefreshJumpList()
            End If

        Catch
        End Try
        EnvironmentSettings.PlayerAutoSwitched = False
        EnvironmentConfiguration.StartupWindow = ApplicationWindowType.Taskbar
        MainWindow.Visible = True

        ' The maximised state saved in the panel configuration is reapplied, not the state the
        ' window had when hidden.
        If PanelConfiguration.MainForm.WindowState <> FormWindowState.Maximized Then
            MainWindow.WindowState = FormWindowState.Normal
        Else
            MainWindow.WindowState = FormWindowState.Maximized
        End If
        ' Mono raises no Resize for the restored state, so the window's next minimise would not be
        ' seen as one and would leave it minimised outside the tray, with no icon to bring it back.
        MainWindow.lastWindowState = FormWindowState.Normal
        Player.SuspendFftTimer(False)
        MainWindow.Invalidate()
        Win32.SetForegroundWindow(MainWindow.Handle)
    End Sub

    ''' <summary>
    ''' Only one of the compact and mini players is open at a time. Showing the compact player
    ''' closes the mini player and hides the main window. Hiding it restores the main window and
    ''' closes the compact player, whose FormClosed handler clears the field. The FFT timer is
    ''' suspended while the compact player is shown, and plugins are notified in every case.
    ''' </summary>
    Public Shared Sub ShowCompactPlayer(show As Boolean)
        If show Then
            If MiniPlayer IsNot Nothing Then ShowMiniPlayer(False)
            If CompactPlayer Is Nothing Then
                CompactPlayer = New MusicBeeMain.CompactPlayer()
                AddHandler CompactPlayer.FormClosed, AddressOf compactPlayer_FormClosed
                CompactPlayer.Show()
                TaskBar.RefreshJumpList()
                ' The startup window is recorded only when the user switched players, not when the
                ' player was switched automatically.
                If Not EnvironmentSettings.PlayerAutoSwitched Then EnvironmentConfiguration.StartupWindow = ApplicationWindowType.CompactPlayer
            ElseIf Not CompactPlayer.Visible Then
                CompactPlayer.Show()
            End If
            MainWindow.Visible = False
            CompactPlayer.Activate()
        ElseIf CompactPlayer IsNot Nothing Then
            EnvironmentSettings.PlayerAutoSwitched = False
            EnvironmentConfiguration.StartupWindow = ApplicationWindowType.Taskbar
            MainWindow.Visible = True
            MainWindow.WindowState = If(PanelConfiguration.MainForm.WindowState = FormWindowState.Maximized, FormWindowState.Maximized, FormWindowState.Normal)
            CompactPlayer.Close()
            ' The main player's panel is laid out with its own options again.
            MusicBeeMain.OnNotifyPlayerSettingsChanged()
        End If
        Player.SuspendFftTimer(show)
        PluginManager.Notify(PluginNotifyType.ApplicationWindowChanged)
    End Sub

    Public Shared Sub RestartCompactPlayer()
        ' Requires an open compact player. Closing it clears the field through
        ' compactPlayer_FormClosed, so ShowCompactPlayer(True) builds a new one.
        CompactPlayer.Close()
        ShowCompactPlayer(True)
    End Sub

    Private Shared Sub compactPlayer_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' The handler is removed before the field is cleared, since after that the old window can
        ' no longer be reached by name.
        RemoveHandler CompactPlayer.FormClosed, AddressOf compactPlayer_FormClosed
        CompactPlayer = Nothing
        TaskBar.RefreshJumpList()
    End Sub

    Public Shared Sub ShowMiniPlayer(show As Boolean)
        If show Then
            If CompactPlayer IsNot Nothing Then ShowCompactPlayer(False)
            ' MinimiseTo is forced to NotificationTray only while the main window is minimised and
            ' the mini player shown. The Finally restores the user's setting even if that throws.
            Dim minimiseTo As ApplicationWindowType = GuiSettings.MinimiseTo
            GuiSettings.MinimiseTo = ApplicationWindowType.NotificationTray
            Try
                MainWindow.WindowState = FormWindowState.Minimized
                If MiniPlayer Is Nothing Then
                    MiniPlayer = New MiniPlayer()
                    AddHandler MiniPlayer.Restart, AddressOf miniPlayer_Restart
                    AddHandler MiniPlayer.FormClosed, AddressOf miniPlayer_FormClosed
                    MiniPlayer.Show()
                    TaskBar.RefreshJumpList()
                    If Not EnvironmentSettings.PlayerAutoSwitched Then EnvironmentConfiguration.StartupWindow = ApplicationWindowType.MiniPlayer
                ElseIf Not MiniPlayer.Visible Then
                    MiniPlayer.Show()
                End If
                MiniPlayer.Activate()
            Finally
                GuiSettings.MinimiseTo = minimiseTo
            End Try
        ElseIf MiniPlayer IsNot Nothing Then
            MiniPlayer.Close()
            TaskBar.RefreshJumpList()
            ' Closing the mini player restores the main window, including its tray-icon and
            ' window-state handling.
            RestoreMainWindow()
        End If
        Player.SuspendFftTimer(show)
        PluginManager.Notify(PluginNotifyType.ApplicationWindowChanged)
    End Sub

    Private Shared Sub miniPlayer_Restart()
        ' Close clears the field through miniPlayer_FormClosed, so ShowMiniPlayer(True) creates a
        ' fresh mini player.
        MiniPlayer.Close()
        ShowMiniPlayer(True)
    End Sub

    Private Shared Sub miniPlayer_FormClosed(sender As Object, e As FormClosedEventArgs)
        RemoveHandler MiniPlayer.Restart, AddressOf miniPlayer_Restart
        RemoveHandler MiniPlayer.FormClosed, AddressOf miniPlayer_FormClosed
        MiniPlayer = Nothing
    End Sub

    ''' <summary>
    ''' If the playing file is among the updated files (matched by UniqueIdentifier, first match
    ''' only), a different instance's data is copied onto the playing instance. Artwork is reset
    ''' when the update was to artwork or to unspecified fields (TagCode.None). The main window and
    ''' any open player windows are then refreshed.
    ''' </summary>
    Public Shared Sub OnNotifyFilesUpdated(files As IList(Of Media.MediaFile), updatedField As Media.TagCode, Optional libraryInvalidated As Boolean = False)
        Dim currentFile As Media.MediaFile = Player.CurrentMedia
        If currentFile IsNot Nothing AndAlso files IsNot Nothing Then
            Dim currentId As Long = currentFile.UniqueIdentifier, fileCount As Integer = files.Count
            For i As Integer = 0 To fileCount - 1
                If files(i).UniqueIdentifier = currentId Then
                    Dim file As MediaFile = files(i)
                    If file IsNot currentFile Then file.CopyTo(currentFile)
                    If updatedField = TagCode.None OrElse updatedField = TagCode.Artwork Then Media.AlbumArtworkManager.NowPlaying.ResetArtwork(currentFile, True)
                    Exit For
                End If
            Next
        End If
        MusicBeeMain.RefreshFiles(files, updatedField, libraryInvalidated)
        If MiniPlayer IsNot Nothing Then MiniPlayer.RefreshFiles(files, updatedField)
        If CompactPlayer IsNot Nothing Then CompactPlayer.RefreshFiles(files, updatedField)
    End Sub

    Public Shared Sub OnNotifyFilesMoved(moveToLibrary As Boolean)
        MusicBeeMain.OnNotifyFilesMoved(moveToLibrary)
    End Sub

    Public Shared Sub OnSelectedFilesChanged()
        ' The tag editor is reopened on the new selection so it follows the selected files.
        If DialogWindows.IsTagEditorOpen Then Commands.Invoke(ApplicationCommand.EditProperties, Nothing, Nothing) 'needed to refresh list of supported fields etc
    End Sub

    Public Shared Function GetFiles(mode As FileSelectMode) As ItemList(Of Media.MediaFile)
        ' The focused Now Playing assistant window wins. Otherwise the active window is used,
        ' unless a plugin covers the main window, in which case there are no files.
        Dim parentWindow As MusicBeeParentWindow = DialogWindows.NowPlayingAssistantFocusedWindow
        If parentWindow Is Nothing Then
            If PluginManager.MainWindowCovered Then Return Nothing
            parentWindow = ActiveWindow
        End If
        Dim grid As IMediaFileGrid = Nothing, origin As ContentLocation = Nothing, files As ItemList(Of Media.MediaFile) = Nothing
        parentWindow.TryGetFiles(mode, grid, origin, files)
        ' Callers get Nothing, never an empty list, when nothing is selected.
        Return If(files Is Nothing OrElse files.Count = 0, Nothing, files)
    End Function

End Class
