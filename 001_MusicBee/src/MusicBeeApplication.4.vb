' Shuts the application down in a fixed order, shows the splash screen, runs the timed
' auto-shutdown, and subscribes the commands class to player and storage events. StartShutdown
' does most of the work. It guards against running twice and lets the user cancel through up to
' three prompts. It then disposes services, closes playback and file handling, saves the library,
' settings and history, stops plug-ins, and finally deletes queued temporary files. The shared
' State value steps through Closing, ShuttingDown, ShutdownReady and Shutdown as that sequence
' moves on. AutoShutdownHandler keeps one shared one-second timer whose countdown ends in
' ShutdownNow, which may call InitiateApplicationShutdown to close the windows.
Imports MusicBee.Api.Enums
Imports PortableDeviceApiLib
Imports System.Runtime.InteropServices
Imports MusicBee.Controls
Imports MusicBee.Api

Partial Friend Class MusicBeeApplication


    Partial Friend Class Startup

        ''' <summary>
        ''' Delegate type for a method that takes a play action and a list of media files, so such a
        ''' method can be passed where a Delegate is required.
        ''' </summary>
        Private Delegate Sub PlayStartupListNowDelegate(ByVal action As Media.PlayAction, ByVal files As IList(Of Media.MediaFile))

    End Class

    ''' <summary>
    ''' Groups the ways of closing: closing the windows, restarting the program, and the full close
    ''' sequence in StartShutdown.
    ''' </summary>
    Public Class Shutdown

        ''' <summary>
        ''' The mini player or compact player, when present, is closed before the main window (so
        ''' the compact player's bounds are kept in the settings saved on closing).
        ''' </summary>
        Public Shared Sub InitiateApplicationShutdown()
            If (MiniPlayer IsNot Nothing) Then
                MiniPlayer.Close()
            End If
            If CompactPlayer IsNot Nothing Then CompactPlayer.Close()
            MainWindow.Close()
        End Sub

        ''' <summary>
        ''' State is set to Shutdown before the windows close, and a new instance of the same
        ''' executable is started with the /Restart argument only after the Close calls have
        ''' returned.
        ''' </summary>
        Public Shared Sub RestartApplication()
            State = ApplicationState.Shutdown
            InitiateApplicationShutdown()
            Process.Start(Application.ExecutablePath, "/Restart")
        End Sub

        ''' <summary>
        ''' Returns False only when the user cancels at a prompt, and then resets isCloseStarted so
        ''' a later attempt runs again; True means closing may proceed, including when a close is
        ''' already under way.
        ''' </summary>
        Public Shared Function StartShutdown(ByVal reason As System.Windows.Forms.CloseReason) As Boolean
            ' A second call while a close is in progress returns True at once, so the sequence
            ' never runs twice.
            If isCloseStarted Then Return True
            isCloseStarted = True

            ' When closing during startup, every prompt, dispose and save step is skipped; only
            ' the state changes and the temporary files below are deleted.
            If (State = ApplicationState.Startup) Then
                State = ApplicationState.Shutdown
            Else
                ' No prompts are shown when Windows itself is shutting down.
                If reason <> CloseReason.WindowsShutDown Then
                    Dim userClosing As Boolean
                    ' A close by the user or by an Application.Exit call counts as user closing;
                    ' other reasons, such as task manager closing, do not, and then only the tag
                    ' editor check below runs.
                    Select Case reason
                        Case CloseReason.UserClosing
                            userClosing = True
                        Case CloseReason.ApplicationExitCall
                            userClosing = True
                        Case Else
                            userClosing = False
                    End Select

                    ' Cancel in the tag editor save prompt aborts the close; the flag is reset so
                    ' the next attempt is not treated as already started.
                    If DialogWindows.SaveTagEditorFileIfDirty(userClosing) = DialogResult.Cancel Then
                        isCloseStarted = False
                        Return False
                    End If
                    If userClosing Then
                        ' Both prompts default to No, and any answer other than Yes cancels the
                        ' close.
                        If Media.FileManager.PendingUnsavedFileCount > 0 AndAlso
                            ConfirmationDialog.ShowPrompt(MessageBoxIcon.Warning,
                                                    Localisation.GetTranslation("Main.msg.Unsf-dywt", "Files are still being saved - do you want to leave them unsaved and close MusicBee anyway?"),
                                                    MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                            isCloseStarted = False
                            Return False
                        End If
                        If MusicBeeMain.IsBackgroundTaskRunning AndAlso
                            ConfirmationDialog.ShowPrompt(MessageBoxIcon.Warning,
                                                    Localisation.GetTranslation("Main.msg.Btasr-dywt", "Background tasks are still running - do you want to terminate them and close MusicBee anyway?"),
                                                    MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                            isCloseStarted = False
                            Return False
                        End If
                    End If
                End If

                ' From here on the close can no longer be cancelled.
                PluginManager.Notify(Nothing, PluginNotifyType.ShutdownStarted, False)
                State = ApplicationState.Closing
                ActiveWindow.Visible = False

                ' These disposals share one Try, so an exception in one skips the rest of this
                ' group and is swallowed; the later steps still run.
                Try
                    Media.AlbumArtworkManager.Dispose()
                    Media.LyricsManager.Dispose()
                    Media.ArtistManager.Dispose()
                    AutoShutdownHandler.Dispose()
                    NotificationTray.Dispose()
                    MusicBeeMain.OnApplicationClosing()
                    KeyboardHandler.Dispose()
                    PictureViewer.Dispose()
                    MiniLyricsHelperPlugin.Dispose()
                Catch
                End Try

                ' Playback, downloads and file handling each get their own Try, so a failure in
                ' one does not stop the others; FileManager.Close also receives the close reason.
                Try
                    Media.PlayManager.Close()
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
                Try
                    Media.DownloadManager.Close()
                Catch
                End Try
                Try
                    Media.FileManager.Close(reason)
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
                ' The files are saved and plug-ins told of them: no further asynchronous
                ' notifications, and a stream closed from here on starts no save.
                State = ApplicationState.ShuttingDown
                ' A failure to save the library is logged, and shown to the user only for
                ' UserClosing, not for Application.Exit or a Windows shutdown.
                Try
                    Media.Library.SaveLibrary()
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                    If reason = CloseReason.UserClosing Then
                        ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.UnstLDB", "Unable to save the Library database:") + Environment.NewLine + ex.Message)
                    End If
                End Try

                ' Dialog state saving errors are ignored silently, while user configuration and
                ' play history errors below are logged.
                Try
                    Settings.DialogStateSettings.SaveSettings()
                Catch
                End Try

                Try
                    Settings.UserConfiguration.SaveSettings()
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
                Try
                    Media.PlayHistoryManager.Save()
                Catch ex As Exception
                    ErrorHandler.LogError(ex)
                End Try
                ' Flush failures of the web history and storage are ignored.
                Try
                    Media.FileManager.WebHistory.Flush()
                Catch
                End Try

                Try
                    Media.StorageManager.Flush()
                Catch
                End Try

                ' Everything is saved: plug-ins queue no more events.
                State = ApplicationState.ShutdownReady
                ' Plug-ins are stopped and the player and DSP released only after every save step
                ' above has run.
                Try
                    PluginManager.Stop()
                    Media.Player.Dispose()
                    Media.DspManager.Dispose()
                Catch ex As Exception
                End Try

                State = ApplicationState.Shutdown
                ' The three wait handles are disposed last, after the state has reached Shutdown.
                StartupReady.Dispose()
                StorageLoaded.Dispose()
                DisplayReady.Dispose()
            End If

            ' The queued URLs are copied under the lock and deleted outside it, so file I/O does
            ' not hold the lock; this runs on both branches above.
            Dim fileUrls() As Url
            SyncLock FileLocation.CleanUpFileUrls
                fileUrls = FileLocation.CleanUpFileUrls.ToArray
            End SyncLock

            For Each fileUrl In fileUrls
                ' Each delete failure is ignored so that one locked file does not stop the rest
                ' from being removed.
                Try
                    If Win32.NativeIO.File.Exists(fileUrl) Then
                        System.IO.File.Delete(fileUrl)
                    End If
                Catch
                End Try
            Next

            Return True
        End Function




    End Class

    ''' <summary>
    ''' Borderless splash form, centred on screen and kept out of the taskbar, sized to its
    ''' background image and showing a wait cursor.
    ''' </summary>
    Private NotInheritable Class MusicBeeSplashScreen
        Inherits Form

        Public Sub New()
            Me.Cursor = Cursors.WaitCursor

            SuspendLayout()

            AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            ClientSize = ImageGallery.SplashScreenBackground.Size
            ControlBox = False
            FormBorderStyle = FormBorderStyle.None
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterScreen
            BackgroundImage = ImageGallery.SplashScreenBackground
            BackgroundImageLayout = ImageLayout.None


            ' When the image's top-left pixel is not fully opaque, the window is clipped to a
            ' rectangle whose corners are cut back by four pixels in small steps.
            If ImageGallery.SplashScreenBackground.GetPixel(0, 0).A <> 255 Then
                Using formGraphicsPath As New System.Drawing.Drawing2D.GraphicsPath
                    Dim sWidth, sHeight As Integer
                    sWidth = Me.Width
                    sHeight = Me.Height

                    ' For a 400 by 300 form the outline runs from (4,0) to (396,0), steps down
                    ' through (398,1), (399,2) and (399,3) to (400,4), and so on around each
                    ' corner back to (2,1).
                    formGraphicsPath.AddLines(New Point() {New Point(4, 0),
                                                           New Point(sWidth - 4, 0),
                                                           New Point(sWidth - 2, 1),
                                                           New Point(sWidth - 1, 2),
                                                           New Point(sWidth - 1, 3),
                                                           New Point(sWidth, 4),
                                                           New Point(sWidth, sHeight - 4),
                                                           New Point(sWidth - 1, sHeight - 3),
                                                           New Point(sWidth - 1, sHeight - 2),
                                                           New Point(sWidth - 2, sHeight - 1),
                                                           New Point(sWidth - 4, sHeight),
                                                           New Point(4, sHeight),
                                                           New Point(2, sHeight - 1),
                                                           New Point(1, sHeight - 2),
                                                           New Point(1, sHeight - 3),
                                                           New Point(0, sHeight - 4),
                                                           New Point(0, 4),
                                                           New Point(1, 3),
                                                           New Point(1, 2),
                                                           New Point(2, 1)})
                    Me.Region = New Region(formGraphicsPath)
                End Using
            End If
            ' ResumeLayout(False) resumes layout without forcing an immediate layout pass.
            ResumeLayout(False)
        End Sub



    End Class

    ''' <summary>
    ''' Shared state holds at most one timer and the seconds left in the countdown; Activate, the
    ''' tick handler and StartShutdown all call Dispose to stop the timer.
    ''' </summary>
    Public Class AutoShutdownHandler
        Private Shared shutdownTimer As Timer = Nothing
        ''' <summary>
        ''' Seconds remaining in an elapsed-duration countdown, decremented once per tick.
        ''' </summary>
        Private Shared shutdownTicks As Integer

        Public Shared Sub Activate(ByVal activate As Boolean)
            Settings.EnvironmentConfiguration.AutoShutdown.Activated = activate

            ' Any earlier timer is released first, so calling Activate again restarts the
            ' countdown rather than adding a second timer.
            Dispose()

            ' With a positive fade start, the player fades from that point for the rest of the
            ' shutdown period (period minus fade start); otherwise the fade is cleared by passing
            ' zero for both.
            If Settings.EnvironmentConfiguration.AutoShutdown.Activated AndAlso Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart > 0 Then
                Media.Player.SetAutoFade(Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart, CType(Settings.EnvironmentConfiguration.AutoShutdown.ShutdownPeriod.MilliSeconds, TimePoint) - Settings.EnvironmentConfiguration.AutoShutdown.ShutdownFadeStart)
            Else
                Media.Player.SetAutoFade(CType(0, TimePoint), CType(0, Duration))
            End If

            If Settings.EnvironmentConfiguration.AutoShutdown.Activated AndAlso Settings.EnvironmentConfiguration.AutoShutdown.ShutdownTrigger = ShutdownTrigger.ElapsedDuration Then
                shutdownTimer = New Timer
                ' Only whole minutes count: a period of 90,500 ms gives 90500 \ 60000 = 1, so 60
                ' ticks of one second each.
                shutdownTicks = (Settings.EnvironmentConfiguration.AutoShutdown.ShutdownPeriod.MilliSeconds \ 60000) * 60
                shutdownTimer.Interval = 1000
                AddHandler shutdownTimer.Tick, AddressOf shutdownTimer_Tick
                shutdownTimer.Start()
            End If
        End Sub

        Public Shared Sub Dispose()
            If shutdownTimer IsNot Nothing Then
                shutdownTimer.Dispose()
                shutdownTimer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The countdown ends on the tick that takes shutdownTicks to zero or below, which from 60
        ''' is the 60th second. A period under one minute gives 0 ticks, so the first tick, after
        ''' one second, already shuts down.
        ''' </summary>
        Private Shared Sub shutdownTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
            shutdownTicks -= 1
            If shutdownTicks > 0 Then
                ShowStatus()
            Else
                ' The timer is disposed before acting so it cannot tick again while the shutdown
                ' runs.
                MusicBeeMain.StatusActivityText = ""
                Dispose()
                ShutdownNow()
            End If
        End Sub

        ''' <summary>
        ''' Sleep and StopPlayback turn auto-shutdown off. The turn-off and exit modes leave
        ''' Activated set, record in Triggered whether the computer is to be turned off, and then
        ''' close the windows through Invoke.
        ''' </summary>
        Public Shared Sub ShutdownNow()
            Select Case Settings.EnvironmentConfiguration.AutoShutdown.ShutdownMode
                Case ShutdownMode.Sleep
                    Settings.EnvironmentConfiguration.AutoShutdown.Activated = False
                    Win32.ShutdownMachine(False)
                Case ShutdownMode.TurnOffComputer, ShutdownMode.ExitApplication
                    Settings.EnvironmentConfiguration.AutoShutdown.Triggered = (Settings.EnvironmentConfiguration.AutoShutdown.ShutdownMode = ShutdownMode.TurnOffComputer)
                    Invoke(Sub() Shutdown.InitiateApplicationShutdown())
                Case ShutdownMode.StopPlayback
                    Settings.EnvironmentConfiguration.AutoShutdown.Activated = False
                    ' Playback is stopped through Invoke and the auto-fade is then cleared.
                    Invoke(Sub() Media.PlayManager.Stop(-1))
                    Media.Player.SetAutoFade(CType(0, TimePoint), CType(0, Duration))
            End Select
        End Sub

        ''' <summary>
        ''' Writes the countdown or trigger into the status text, or clears it when auto-shutdown is
        ''' off.
        ''' </summary>
        Public Shared Sub ShowStatus()
            If Not Settings.EnvironmentConfiguration.AutoShutdown.Activated Then
                MusicBeeMain.StatusActivityText = ""
                Return
            End If

            Dim modeString As String
            ' A mode not listed here leaves modeString as Nothing.
            Select Case Settings.EnvironmentConfiguration.AutoShutdown.ShutdownMode
                Case ShutdownMode.TurnOffComputer
                    modeString = Localisation.GetTranslation("AutoSD.msg.Cowishut", "Computer will shutdown")
                Case ShutdownMode.Sleep
                    modeString = Localisation.GetTranslation("AutoSD.msg.Cowisle", "Computer will sleep")
                Case ShutdownMode.StopPlayback
                    modeString = Localisation.GetTranslation("AutoSD.msg.Plwistop", "Playback will stop")
                Case ShutdownMode.ExitApplication
                    modeString = Localisation.GetTranslation("AutoSD.msg.MBwillcl", "MusicBee will close")
            End Select


            Select Case Settings.EnvironmentConfiguration.AutoShutdown.ShutdownTrigger
                Case ShutdownTrigger.ElapsedDuration
                    ' Above 90 seconds the time is shown in minutes, rounded by CInt with banker's
                    ' rounding: 150 ticks gives 2.5, shown as 2, and 91 ticks gives about 1.52,
                    ' shown as 2. At 90 seconds or fewer it is formatted from a Duration built
                    ' from the milliseconds, for example Duration(90000) for 90 ticks.
                    If shutdownTicks > 90 Then
                        MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("AutoSD.msg.0in1mins", "{0} in {1} minutes"), modeString, CInt(shutdownTicks / 60))
                    Else
                        MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("AutoSD.msg.0in1", "{0} in {1}"), modeString, New Duration(shutdownTicks * 1000).ToString)
                    End If
                ' The end-of-playlist and end-of-track triggers have no countdown here; only the
                ' message is set.
                Case ShutdownTrigger.EndOfPlaylist
                    MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("AutoSD.msg.endofpl", "{0} at the end of the playlist"), modeString)
                Case ShutdownTrigger.EndOfTrack
                    MusicBeeMain.StatusActivityText = String.Format(Localisation.GetTranslation("AutoSD.msg.endofct", "{0} at the end of the current track"), modeString)
            End Select
        End Sub

    End Class

    Partial Public Class Commands

        ''' <summary>
        ''' ILCreateFromPath turns a path into an item ID list that must be released with ILFree,
        ''' and SHOpenFolderAndSelectItems opens a folder window with the given items selected.
        ''' </summary>
        <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> _
        Private Shared Function ILCreateFromPath(ByVal path As String) As IntPtr
        End Function

        <DllImport("shell32.dll")> _
        Private Shared Sub ILFree(ByVal pidl As IntPtr)
        End Sub

        <DllImport("shell32.dll")> _
        Private Shared Function SHOpenFolderAndSelectItems(ByVal pidlFolder As IntPtr, ByVal cidl As UInt32, <MarshalAs(UnmanagedType.LPArray)> ByVal apidl() As IntPtr, ByVal dwFlags As UInt32) As Int32
        End Function

        ''' <summary>
        ''' Runs once, before the first use of Commands, and subscribes the class's handlers to
        ''' player, play manager, storage and CD art display events.
        ''' </summary>
        Shared Sub New()
            AddHandler Media.Player.PlayStarted, AddressOf Player_PlayStarted
            AddHandler Media.PlayManager.PlayStopped, AddressOf PlayManager_PlayStopped
            AddHandler Media.Player.StopAfterCurrentChanged, AddressOf Player_StopAfterCurrentChanged
            AddHandler Media.StorageManager.CdMediaStatusChange, AddressOf CdManager_CdMediaStatusChange
            AddHandler CdArtDisplay.RatingChanged, AddressOf CdArtDisplay_RatingChanged
        End Sub

    End Class

End Class
