Imports System.IO
Imports Xunit
Imports MusicBee
Imports MusicBee.Settings

' UserConfiguration saves each settings section with XmlStreamWriter into one file and loads the
' sections back through the ApplicationSettings reader.
Public Class SettingsTests
    Implements IDisposable

    Private ReadOnly settingsFile As String = Path.Combine(Path.GetTempPath(), "mbsettings" & Guid.NewGuid().ToString("N") & ".ini")

    Public Sub Dispose() Implements IDisposable.Dispose
        If File.Exists(settingsFile) Then File.Delete(settingsFile)
    End Sub

    Private Sub SaveSection(save As Action(Of XmlStreamWriter))
        Using writer As New XmlStreamWriter(New Url(settingsFile))
            writer.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            writer.WriteLine("<ApplicationSettings>")
            save(writer)
            writer.WriteLine("</ApplicationSettings>")
        End Using
    End Sub

    <Fact>
    Public Sub GuiSettingsSavedAndLoadedAgainKeepTheirValues()
        ' A load with no file gives every setting its starting value.
        GuiSettings.Load(New ApplicationSettings("", False, Nothing))
        GuiSettings.SkinFilename = "Dark.xml"
        GuiSettings.ShowSplashScreen = True
        GuiSettings.MinimiseTo = ApplicationWindowType.NotificationTray
        GuiSettings.DefaultFont = New Font(FontFamily.GenericSansSerif, 9.5F, FontStyle.Bold)
        KeyboardHandler.AddKeyCommandPair(Keys.Control Or Keys.P, True, ApplicationCommand.GeneralToggleShuffle)
        SaveSection(AddressOf GuiSettings.Save)

        GuiSettings.Load(New ApplicationSettings("", False, Nothing))
        Assert.Null(GuiSettings.SkinFilename)
        GuiSettings.Load(New ApplicationSettings(settingsFile, False, Nothing))

        Assert.Equal("Dark.xml", GuiSettings.SkinFilename)
        Assert.True(GuiSettings.ShowSplashScreen)
        Assert.Equal(ApplicationWindowType.NotificationTray, GuiSettings.MinimiseTo)
        Assert.Equal(9.5F, GuiSettings.DefaultFont.SizeInPoints)
        Assert.Equal(FontStyle.Bold, GuiSettings.DefaultFont.Style)
        Assert.Equal(Keys.Control Or Keys.P, KeyboardHandler.GetKey(ApplicationCommand.GeneralToggleShuffle))
    End Sub

End Class
