' Holds process-wide environment facts in shared fields, most of them computed once by the shared
' constructor: install-relative paths, an OS family from the Windows version, the desktop
' composition flag, a light-theme flag read from the user's registry, a three-part version string
' and culture-derived number and date formats. The fields that are not ReadOnly, such as
' NonAdminUser and AppDataRootFolder, are left for other code to assign. GetFolders reads them, so
' its result reflects whatever they hold when it is called.
Imports System.Runtime.InteropServices

Friend NotInheritable Class AppEnvironment

#Region "API"

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmIsCompositionEnabled(ByRef pfEnabled As Boolean) As Integer
    End Function

    <DllImport("dwmapi.dll")>
    Private Shared Sub DwmGetColorizationColor(ByRef pcrColorization As Integer, <MarshalAs(UnmanagedType.Bool)> ByRef pfOpaqueBlend As Boolean)
    End Sub

#End Region

#Region "Public"

    Public Shared ReadOnly OsFamily As ViewMode2
    Public Shared ReadOnly CompositionEnabled As Boolean = False
    Public Shared ReadOnly LightWindowsFlag As Boolean = False
    Public Shared ReadOnly InstallPath As String
    Public Shared NonAdminUser As Boolean = False
    Public Shared AppDataRootFolder As FolderPath
    Public Shared AppDataSettingsFolder As FolderPath
    Public Shared ReadOnly AppDataResolver As PathResolver
    Public Shared AppDataInstallFolder As FolderPath
    Public Shared DefaultFileFlag As Long
    Public Shared DarkMode As Boolean
    Public Shared ReadOnly Version, LanguageCode, DateFormatString, DateTimeFormatString As String
    Public Shared ReadOnly DecimalSeparator As Char
    Public Shared ReadOnly IsDecimalDot As Boolean
    Public Shared ReadOnly DateTimeCulture As Globalization.CultureInfo
    ''' <summary>
    ''' A negative system setting becomes 9 lines per wheel notch; zero or positive values are used
    ''' as they are.
    ''' </summary>
    Public Shared ReadOnly MouseWheelScrollRange As Integer = If(SystemInformation.MouseWheelScrollLines < 0, 9, SystemInformation.MouseWheelScrollLines)
    Public Shared ThemeMode As ThemeStyle
    Public Shared IsFirstRun As Boolean = False
    Public Shared SaveLangEntries As Boolean = False
    Public Shared RadioSavePath As String = ""
    Public Shared ReadOnly PathComparer As StringComparer = StringComparer.CurrentCultureIgnoreCase
    Public Shared ReadOnly BassDllPath As String
    Public Shared ReadOnly MusicBeeBassDllPath As String
    Public Shared SkinsFolder As FolderPath
    Public Shared MyMusicFolder As FolderPath = New FolderPath(Environment.SpecialFolder.MyMusic)

    Public Shared Function IsDarkThemeSupported() As Boolean

        ' True only when DarkMode is on, the lock mode's numeric value is 10 or more, and no
        ' plugin host control is set.
        Return DarkMode AndAlso CInt(AppSettings2.LockSettings.LockMode) >= 10 AndAlso PluginManager._hostControl Is Nothing

    End Function
    ''' <summary>
    ''' The install-folder copy of subPath always comes first. When NonAdminUser is False, the same
    ''' subPath under AppDataRootFolder is added as a second entry, so callers walking the array see
    ''' the install copy before the app-data one.
    ''' </summary>
    Public Shared Function GetFolders(ByVal subPath As String) As FolderPath()

        Dim ret As FolderPath()
        Dim defFolder As FolderPath = FolderPath.Combine(InstallPath, subPath)

        If NonAdminUser Then

            ret = {defFolder}

        Else

            ret = {defFolder, FolderPath.Combine(AppDataRootFolder, subPath)}

        End If

        Return ret

    End Function

#End Region

    Shared Sub New()

        Dim ver As String()

        Dim location As String = Reflection.Assembly.GetExecutingAssembly().Location
        InstallPath = location.Substring(0, location.LastIndexOf("\"c))
        BassDllPath = InstallPath + "\bass.dll"
        MusicBeeBassDllPath = InstallPath + "\MusicBeeBass.dll"
        SkinsFolder = CType(InstallPath + "\Skins", FolderPath)
        AppDataResolver = New PathResolver(InstallPath + "\AppData")
        AppDataInstallFolder = FolderPath.Combine(InstallPath, "AppData")
        ' Below 6 is unsupported and 10 or above is Windows10. For majors 6 to 9, 6.0 is Vista,
        ' minor 1 is Windows7 and any other minor falls to Windows8, so 6.3 gives Windows8.
        Select Case Environment.OSVersion.Version.Major

            Case Is < 6

                OsFamily = ViewMode2.Unsupported

            Case Is >= 10

                OsFamily = ViewMode2.Windows10

            Case Else

                If Environment.OSVersion.Version.Major = 6 AndAlso Environment.OSVersion.Version.Minor = 0 Then

                    OsFamily = ViewMode2.Vista

                ElseIf Environment.OSVersion.Version.Minor = 1 Then

                    OsFamily = ViewMode2.Windows7

                Else

                    OsFamily = ViewMode2.Windows8

                End If

        End Select

        ThemeMode = ThemeStyle.Auto
        ' The DWM call writes straight into the ReadOnly field, which a shared constructor may do;
        ' its integer result is ignored.
        DwmIsCompositionEnabled(CompositionEnabled)

        ' A missing Personalize key leaves key as Nothing, so GetValue throws, and a non-Integer
        ' value fails the DirectCast. The empty Catch absorbs both, and LightWindowsFlag stays
        ' False.
        Try

            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize", False)

                Dim setting As Object = key.GetValue("SystemUsesLightTheme")

                If setting IsNot Nothing Then LightWindowsFlag = DirectCast(setting, Integer) = 1

            End Using

        Catch

        End Try

        ver = Application.ProductVersion.Split("."c)
        Version = ver(0) + "." + ver(1) + "." + ver(2)
        LanguageCode = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToLower()
        DecimalSeparator = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator(0)
        IsDecimalDot = DecimalSeparator = "."c
        ' A culture with a comma decimal separator gets en-us here, while DateFormatString below
        ' still comes from the current culture.
        DateTimeCulture = If(IsDecimalDot, Globalization.CultureInfo.CurrentCulture, Globalization.CultureInfo.GetCultureInfo("en-us"))
        DateFormatString = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        ' Both dots and colons in the short time pattern become the culture's time separator, so
        ' HH.mm with a colon separator gives HH:mm after the date and a space.
        DateTimeFormatString = DateFormatString + " " + Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.Replace(".", Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator).Replace(":", Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator)

    End Sub

End Class
