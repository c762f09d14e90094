Imports System.Threading
Imports Xunit

' The plug-in host: New Plugin(dllPath) loads the plug-in of 002_ObvaTo (built by the solution as
' mb_TheaterModePlugin.dll and copied beside the tests), hands it the API structure and reads its
' answer; started, the plug-in calls back through that structure.
' The plug-in builds its menu items on the player's notification thread, and libgdiplus measures
' text safely on one thread at a time, so these tests run apart from the other test classes.
<CollectionDefinition("Plug-in host", DisableParallelization:=True)>
Public Class PluginHostCollection
End Class

<Collection("Plug-in host")>
Public Class PluginTests
    Private Shared ReadOnly pluginPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mb_TheaterModePlugin.dll")

    <Fact>
    Public Sub LoadsThePluginAndReadsWhatItAnswers()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        Try
            Assert.Null(plugin.Error)
            ' The plug-in builds its name and description with MB_GetLocalisation, one of the
            ' delegates of the structure it was handed.
            Assert.Equal("Theater Mode", plugin.Name)
            Assert.Equal("Display a customisable theater mode view", plugin.Description)
            Assert.Equal(MusicBee.PluginType.General, plugin.Type)
        Finally
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub MissingFileIsALoadError()
        Dim plugin As New MusicBee.Plugin(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mb_NoSuchPlugin.dll"))
        Assert.IsType(Of IO.FileNotFoundException)(plugin.Error)
        Assert.False(plugin.Initialised)
    End Sub

    <Fact>
    Public Sub StartedPluginAddsItsMenuItemAndCommands()
        Dim plugin As New MusicBee.Plugin(pluginPath)
        Try
            plugin.Enabled = True
            Using started As New ManualResetEvent(False)
                plugin.Startup(Sub(p) started.Set())
                Assert.True(started.WaitOne(20000))
            End Using
            ' PluginStartup reached the plug-in, which answered with MB_AddMenuItem and
            ' MB_RegisterCommand: the main window's View > Layout menu and the hotkey list get them.
            Dim layoutMenu As New MusicBee.Controls.CustomToolStripMenuItem("Layout")
            Dim items As System.Windows.Forms.ToolStripItem() = MusicBee.PluginManager.GetMenuItems("mnuView/submnuLayout/", layoutMenu)
            Assert.Contains(items, Function(item) item.Text = "Start Theater Mode")
            Assert.Contains(MusicBee.PluginManager.RegisteredCommands, Function(command) command.Key = "View: Theater Mode - Show List")
        Finally
            plugin.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub InitialiseLoadsThePluginsOfThePluginsFolder()
        Dim pluginsFolder As String = IO.Path.Combine(MusicBee.Settings.EnvironmentSettings.StartupPath, "Plugins")
        IO.Directory.CreateDirectory(pluginsFolder)
        IO.File.Copy(pluginPath, IO.Path.Combine(pluginsFolder, "mb_TheaterModePlugin.dll"), True)
        MusicBee.Settings.EnvironmentConfiguration.PluginState = New List(Of MusicBee.PluginState)
        MusicBee.PluginManager.Initialise()
        ' Loading runs on the thread pool.
        Dim deadline As Date = Date.UtcNow.AddSeconds(20)
        While MusicBee.PluginManager.ActivePlugins.Length = 0 AndAlso Date.UtcNow < deadline
            Thread.Sleep(50)
        End While
        Try
            Assert.Contains(MusicBee.PluginManager.ActivePlugins, Function(plugin) plugin.Name = "Theater Mode" AndAlso plugin.Enabled)
            Assert.Contains(MusicBee.Settings.EnvironmentConfiguration.PluginState, Function(state) state.Title = "Theater Mode" AndAlso state.Enabled)
        Finally
            For Each plugin As MusicBee.Plugin In MusicBee.PluginManager.ActivePlugins
                plugin.Unload()
            Next
        End Try
    End Sub
End Class
