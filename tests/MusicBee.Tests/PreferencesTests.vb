Imports System.IO
Imports System.Reflection
Imports Xunit
Imports MusicBee
Imports MusicBee.Settings

' Edit > Preferences: SystemConfigurationDialog shows a page per entry; Save has every opened page
' write its controls to the settings and raises ApplyChanges, where the host saves the settings
' file that the next start loads.
Public Class PreferencesTests
    Implements IDisposable

    Private ReadOnly settingsFile As String = Path.Combine(Path.GetTempPath(), "mbprefs" & Guid.NewGuid().ToString("N") & ".ini")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(settingsFile) Then File.Delete(settingsFile)
    End Sub

    Private Shared Function GetField(owner As Object, name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
    End Function

    Private Sub SaveGuiSettings(sender As Object, e As EventArgs)
        Using writer As New XmlStreamWriter(New Url(settingsFile))
            writer.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            writer.WriteLine("<ApplicationSettings>")
            GuiSettings.Save(writer)
            writer.WriteLine("</ApplicationSettings>")
        End Using
    End Sub

    <Fact>
    Public Sub SettingChangedOnAPageAndSavedIsReadBackAtTheNextLoad()
        GuiSettings.Load(New ApplicationSettings("", False, Nothing))
        GuiSettings.ShowSplashScreen = False
        Using dialog As New SystemConfigurationDialog(Point.Empty)
            ' The General page is opened with the dialog.
            Dim generalPage = CType(GetField(dialog, "panels"), Controls.SettingsPanel())(0)
            Assert.IsType(Of SystemConfigurationPanel1)(generalPage)
            CType(GetField(generalPage, "generalShowSplashScreen"), Controls.CheckBox).Checked = True
            AddHandler dialog.ApplyChanges, AddressOf SaveGuiSettings

            Dim saved = CBool(GetType(SystemConfigurationDialog).GetMethod("SaveSettings", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dialog, Nothing))

            Assert.True(saved)
        End Using
        GuiSettings.Load(New ApplicationSettings("", False, Nothing))
        Assert.False(GuiSettings.ShowSplashScreen)
        GuiSettings.Load(New ApplicationSettings(settingsFile, False, Nothing))
        Assert.True(GuiSettings.ShowSplashScreen)
    End Sub

End Class
