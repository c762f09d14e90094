''' <summary>
''' Holds one highlighting rule: a name, a query filter, a colour, flags and an optional icon file.
''' The icon is read from the Icons folder under the startup path the first time Icon is used, and
''' it stays cached until Dispose.
''' </summary>
Class HighlightingRule

    Public Name As String
    Public ReadOnly Filter As Media.Query
    Public IconFilename As String
    Public Color As Color
    Public IncludeText As Boolean
    Public Disabled As Boolean
    Private iconLoaded As Boolean = False
    Private cachedIcon As Win32.SynchronisedBitmap

    Public Sub New()
        Me.Filter = New Media.Query
        ' With this constructor the query is empty and the colour is gray, while Name and
        ' IconFilename stay Nothing.
        Me.Color = Color.Gray
    End Sub

    Public Sub New(ByVal name As String, ByVal filter As Media.Query, ByVal iconFileName As String, ByVal color As Color, ByVal includeText As Boolean, ByVal disabled As Boolean)
        Me.Name = name
        Me.Filter = filter
        Me.IconFilename = iconFileName
        Me.Color = color
        Me.IncludeText = includeText
        Me.Disabled = disabled
    End Sub

    Public Sub Dispose()
        iconLoaded = False
        If cachedIcon IsNot Nothing Then
            cachedIcon.Dispose()
            cachedIcon = Nothing
        End If
    End Sub

    Public ReadOnly Property Icon As Win32.SynchronisedBitmap
        Get
            ' The flag is set before loading, so a missing or unreadable file is tried only once.
            ' Icon then returns Nothing until Dispose clears the flag.
            If Not iconLoaded Then
                iconLoaded = True
                If Not String.IsNullOrEmpty(Me.IconFilename) Then
                    Try
                        cachedIcon = Win32.SynchronisedBitmap.CreateFromImage(ImagingHelper.CreateBitmapFromFile(FileLocation.BuildUrl(Settings.EnvironmentSettings.StartupPath, "Icons", Me.IconFilename)))
                    Catch
                    End Try
                End If
            End If
            Return cachedIcon
        End Get
    End Property
End Class
