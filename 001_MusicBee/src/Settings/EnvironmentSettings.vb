' Gathers facts about the operating system, desktop composition, install folder and current
' culture once, in the shared constructor, and exposes them as shared fields for the rest of the
' program. The constructor runs before any shared member is first used, so the read-only fields
' never change after that. The writable fields, such as portable mode, the data paths and the lock
' flags, are set by other code. ApplicationDataPath must be set before GetCustomisationFolders is
' called outside portable mode, because that method builds its second folder from it.
Imports System.Windows.Forms
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace Settings
Friend Class EnvironmentSettings

#Region "Environment/OS details/locale settings"

    Public Shared ReadOnly OsVersion As WindowsVersion
    Public Shared ReadOnly IsDwmEnabled As Boolean = False
    Public Shared DwmAccentColor As Color

    Private Declare Function DwmIsCompositionEnabled Lib "dwmapi.dll" (ByRef pfEnabled As Boolean) As Integer
    Private Declare Sub DwmGetColorizationColor Lib "dwmapi.dll" (ByRef colorisationColor As Integer, <MarshalAs(UnmanagedType.Bool)> ByRef colorisationOpaqueBlend As Boolean)

    Public Shared DwmOpaqueAccentColor As Boolean

    Public Shared ReadOnly StartupPath As String
    Public Shared PortableMode As Boolean = False
    Public Shared ApplicationDataPath As FolderLocation
    Public Shared LocalApplicationDataPath As FolderLocation
    Public Shared ReadOnly PortableUrlResolver As PartialUrlResolver
    Public Shared PortableAppDataPath As FolderLocation

    Public Shared CacheExpiryDateTime As Long
    Private Shared appDataPath As FolderLocation = Nothing
    Public Shared ApplicationLocked As Boolean = False
    Public Shared ReadOnly ApplicationVersion As String
    Public Shared ReadOnly Locale As String
    Public Shared ReadOnly DateFormat As String
    Public Shared ReadOnly DateTimeFormat As String
    Public Shared ReadOnly NumberDecimalSeparator As Char
    Public Shared ReadOnly IsAmericanDecimal As Boolean
    Public Shared ReadOnly AmericanFormat As CultureInfo
    ''' <summary>
    ''' A negative value from the system setting is replaced by 9 lines, so callers never get a
    ''' negative line count.
    ''' </summary>
    Public Shared ReadOnly MouseWheelScrollLines As Integer = If(SystemInformation.MouseWheelScrollLines < 0, 9, SystemInformation.MouseWheelScrollLines)
    Public Shared TaskBarEnabled As TaskbarProgressSupport = TaskbarProgressSupport.None

    Public Shared ReadOnly Property ApplicationFullScreenLocked As Boolean
        Get
            ' True only when the application is locked, the configured lock mode is
            ' ApplicationOnly or higher, and no plugin has supplied an application panel.
            Return ApplicationLocked AndAlso EnvironmentConfiguration.ApplicationLock.LockMode >= ApplicationLockMode.ApplicationOnly AndAlso PluginManager.PluginApplicationPanel Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' The startup folder always comes first. For example, "Skins" gives {StartupPath\Skins} in
    ''' portable mode, and otherwise {StartupPath\Skins, ApplicationDataPath\Skins}.
    ''' </summary>
    Public Shared Function GetCustomisationFolders(ByVal folderName As String) As FolderLocation()
        Dim startupFolder = FolderLocation.BuildPath(StartupPath, folderName)

        If PortableMode Then
            Return {startupFolder}
        End If

        Return {startupFolder, FolderLocation.BuildPath(ApplicationDataPath, folderName)}
    End Function

    Public Shared FilesWithMissingTags As Boolean = False
    Public Shared PlayerAutoSwitched As Boolean = False
    Public Shared InitialiseCustomSortMapping As Boolean = False

    Public Shared AmpC As String = "©"
    Public Shared Instruments As String = ""
#End Region

#Region "String comparer methods"
    Public Const StringComparisonCaseSensitive As StringComparison = StringComparison.CurrentCulture
    Public Const StringComparisonSearch As StringComparison = StringComparison.OrdinalIgnoreCase
    Public Const StringComparisonCaseInsensitive As StringComparison = StringComparison.CurrentCultureIgnoreCase
    Public Shared ReadOnly StringComparerCaseInsensitive As StringComparer = StringComparer.CurrentCultureIgnoreCase
#End Region

#Region "Default genre-category mapping"
    Public Shared ReadOnly DefaultGenreCategoryMapping As New List(Of KeyValuePair(Of String, String))
#End Region

#Region "ctor, load, save"

    Public Shared WindowsMusicFolder As FolderLocation = New FolderLocation(Environment.SpecialFolder.MyMusic)

    Shared Sub New()
        Dim executablePath = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim lastSlashPos = executablePath.LastIndexOf(IO.Path.DirectorySeparatorChar)

        ' Drops the file name and its separator, e.g. "C:\Apps\MusicBee.exe" gives "C:\Apps".
        ' Kept in the program's own form of paths (backslashes), as every path it builds on it is.
        StartupPath = Win32.NativeIO.FromSystemPath(executablePath.Substring(0, lastSlashPos))
        ' In portable mode, data is kept in an "AppData" folder beside the executable instead of
        ' in the user profile.
        PortableUrlResolver = New PartialUrlResolver(StartupPath + "\AppData")
        PortableAppDataPath = FolderLocation.BuildPath(StartupPath, "AppData")

        ' Major version below 6 maps to XP, 10 or above to Win10, and 6.0 to Vista. Any other
        ' version with minor 1 (6.1) maps to Win7, and the rest (such as 6.2 or 6.3) map to Win8.
        ' The checks below compare these values by order.
        If Environment.OSVersion.Version.Major < 6 Then
            OsVersion = WindowsVersion.XP

        ElseIf Environment.OSVersion.Version.Major >= 10 Then
            OsVersion = WindowsVersion.Win10

        ElseIf Environment.OSVersion.Version.Major = 6 AndAlso Environment.OSVersion.Version.Minor = 0 Then
            OsVersion = WindowsVersion.Vista

        ElseIf Environment.OSVersion.Version.Minor = 1 Then
            OsVersion = WindowsVersion.Win7

        Else
            OsVersion = WindowsVersion.Win8

        End If


        If OsVersion >= WindowsVersion.Win7 Then
            TaskBarEnabled = TaskbarProgressSupport.Always
        End If

        If OsVersion > WindowsVersion.XP Then
            ' The API writes the flag through the ByRef argument. A ReadOnly field can be filled
            ' this way only inside this shared constructor.
            DwmIsCompositionEnabled(IsDwmEnabled)
            If OsVersion >= WindowsVersion.Win8 Then GetColorisation()
        End If


        ' Keeps the first three parts of the product version, e.g. "3.4.8033.18564" gives
        ' "3.4.8033". The version therefore needs at least three dot-separated parts.
        Dim verTokens = Application.ProductVersion.Split("."c)
        ApplicationVersion = verTokens(0) + "." + verTokens(1) + "." + verTokens(2)

        Locale = CultureInfo.CurrentCulture.TwoLetterISOLanguageName.ToLower()
        ' Only the first character of the culture's decimal separator is kept.
        NumberDecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator(0)
        IsAmericanDecimal = NumberDecimalSeparator = "."c
        ' Gives a culture that always formats numbers with a dot: the current culture if it
        ' already does, otherwise en-US.
        AmericanFormat = If(IsAmericanDecimal, CultureInfo.CurrentCulture, System.Globalization.CultureInfo.GetCultureInfo("en-us"))
        DateFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        ' Dots and colons in the short time pattern are replaced by the culture's time separator.
        ' For example, "HH.mm" with separator ":" becomes "HH:mm".
        DateTimeFormat = DateFormat + " " + CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.Replace(".", CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator).Replace(":", CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator)

    End Sub

    ''' <summary>
    ''' Reads the current DWM colourisation as a packed ARGB integer, together with its opaque-blend
    ''' flag. It is public so it can be called again to pick up a changed accent colour.
    ''' </summary>
    Public Shared Sub GetColorisation()
        Dim colorisationColor As Integer
        DwmGetColorizationColor(colorisationColor, DwmOpaqueAccentColor)
        DwmAccentColor = Color.FromArgb(colorisationColor)
    End Sub
#End Region


End Class
End Namespace
