Imports Xunit
Imports MusicBee.Media

' The shell runs every command through MusicBeeApplication.Commands.Invoke: the main menu's items
' (ToolStripCommandItem) pass their command and their Tag as its parameters.
Public Class ShellTests

    <Fact>
    Public Sub InvokeVolumeMuteTogglesTheMute()
        Dim before As Boolean = Player.VolumeMute
        Try
            MusicBeeApplication.Commands.Invoke(ApplicationCommand.PlaybackVolumeMute)
            Assert.Equal(Not before, Player.VolumeMute)
        Finally
            Player.VolumeMute = before
        End Try
    End Sub

    <Fact>
    Public Sub CommandItemClickRunsItsCommandWithItsTag()
        Dim before As Double = Player.Volume
        Try
            Using item As New ToolStripCommandItem("30%", ApplicationCommand.PlaybackVolumeGoto, FileAutoSelectMode.None, 0.3)
                item.PerformClick()
            End Using
            Assert.Equal(0.3, Player.Volume, 3)
        Finally
            Player.Volume = before
        End Try
    End Sub

    <Fact>
    Public Sub CommandItemWithoutCommandRunsNothing()
        Dim before As Boolean = Player.VolumeMute
        Using item As New ToolStripCommandItem("Device", ApplicationCommand.None)
            item.PerformClick()
        End Using
        Assert.Equal(before, Player.VolumeMute)
    End Sub

    ''' <summary>
    ''' View > Visualiser shows the spectrum over the main panel: stopped, it fills the whole area
    ''' it is given with its blocks, from the top-left corner on.
    ''' </summary>
    <Fact>
    Public Sub StoppedSpectrumFillsTheWholeAreaItIsGiven()
        Using parent As New Control With {.ForeColor = Color.Black}, canvas As New Bitmap(120, 100)
            Dim renderer As New SpectrumVisualiserRenderer(parent) With {.BackgroundColors = New ColorElement(Color.Black, Color.White)}
            renderer.Bounds = New Rectangle(0, 0, 120, 100)
            renderer.SetFillBackground()
            Using g As Graphics = Graphics.FromImage(canvas)
                renderer.OnPaint(g)
            End Using
            renderer.Dispose()
            Assert.NotEqual(Color.White.ToArgb(), canvas.GetPixel(3, 0).ToArgb())
        End Using
    End Sub

    ''' <summary>
    ''' Once the main window is up, CD Art Display is linked, and started from where its install
    ''' registered it when "launch on startup" is set (here a script stands in for it; no display
    ''' window answers, so no link is made).
    ''' </summary>
    <Fact>
    Public Sub CdArtDisplayIsLaunchedOnStartupWhenSoSet()
        Dim started As String = IO.Path.Combine(IO.Path.GetTempPath(), "cdart" & Guid.NewGuid().ToString("N"))
        Dim script As String = started & ".sh"
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "touch " & started & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Dim enabled As Boolean = Settings.ServicesConfiguration.CdArtDisplay.Enabled
        Dim launch As Boolean = Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\CD Art Display").SetValue("", script)
        Try
            Settings.ServicesConfiguration.CdArtDisplay.Enabled = True
            Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup = True
            Assert.False(CdArtDisplay.Initialise(True))
            For i As Integer = 1 To 50
                If IO.File.Exists(started) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.True(IO.File.Exists(started))
        Finally
            Settings.ServicesConfiguration.CdArtDisplay.Enabled = enabled
            Settings.ServicesConfiguration.CdArtDisplay.LaunchOnStartup = launch
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\CD Art Display")
            IO.File.Delete(script)
            If IO.File.Exists(started) Then IO.File.Delete(started)
        End Try
    End Sub

    ''' <summary>
    ''' A command run from a key that fails is handed to the application's thread exception
    ''' handler, as a menu item's is, instead of leaving the message loop (here Minimise fails: there
    ''' is no window).
    ''' </summary>
    <Fact>
    Public Sub FailingKeyCommandIsReportedAsAMenuItemsIs()
        Dim bound As ApplicationCommand = KeyboardHandler.GetCommand(Keys.MediaStop)
        Dim reported As Exception = Nothing
        Dim handler As Threading.ThreadExceptionEventHandler = Sub(sender, e) reported = e.Exception
        KeyboardHandler.RemoveKeyCommandPair(Keys.MediaStop)
        KeyboardHandler.AddKeyCommandPair(Keys.MediaStop, True, ApplicationCommand.ViewApplicationMinimise)
        AddHandler Application.ThreadException, handler
        Try
            ' WM_APPCOMMAND's APPCOMMAND_MEDIA_STOP (13) in the high word.
            Assert.True(KeyboardHandler.ProcessAppCommandKey(New IntPtr(13 << 16)))
            Assert.IsType(Of NullReferenceException)(reported)
        Finally
            RemoveHandler Application.ThreadException, handler
            KeyboardHandler.RemoveKeyCommandPair(Keys.MediaStop)
            If bound <> ApplicationCommand.None Then KeyboardHandler.AddKeyCommandPair(Keys.MediaStop, True, bound)
        End Try
    End Sub

End Class
