' Holds the settings for online services and the CD art display in shared fields, one nested class
' per service. ServicesConfiguration.Load fills each class's fields from an ApplicationSettings
' object, and Save writes them back through an XmlStreamWriter, visiting the nested classes in the
' same order. Each nested class reads and writes the same key names, so Save and Load stay paired
' only while their key strings match exactly. Because every field is shared, all callers see the
' values from the most recent Load or assignment.
Namespace Settings
Class ServicesConfiguration

    ''' <summary>
    ''' Delegates to each nested class in turn, so any field they hold gets its stored value here
    ''' and keeps its initializer value only until this runs.
    ''' </summary>
    Public Shared Sub Load(appSettings As ApplicationSettings)
        LastFm.Load(appSettings)
        CdArtDisplay.Load(appSettings)
        Concerts.Load(appSettings)
        UpcomingReleases.Load(appSettings)
        MiniLyrics.Load(appSettings)
    End Sub

    ''' <summary>
    ''' Writes the same five services that Load reads, in the same order, so every field loaded here
    ''' is also saved.
    ''' </summary>
    Public Shared Sub Save(writer As XmlStreamWriter)
        LastFm.Save(writer)
        CdArtDisplay.Save(writer)
        Concerts.Save(writer)
        UpcomingReleases.Save(writer)
        MiniLyrics.Save(writer)
    End Sub

    Public Class LastFm

        Public Shared SyncLovedTracks, SyncPlayCount As Boolean

        ' load
        Public Shared Sub Load(appSettings As ApplicationSettings)
            SyncLovedTracks = appSettings.GetBoolean("WebLastFmSyncLovedTracks")
            SyncPlayCount = appSettings.GetBoolean("WebLastFmSyncPlayCount")
        End Sub

        ' save
        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("WebLastFmSyncLovedTracks", SyncLovedTracks)
            writer.WriteValue("WebLastFmSyncPlayCount", SyncPlayCount)
        End Sub

    End Class

    Public Class MiniLyrics

        Public Shared SearchEmbedded, SearchDownloaded As Boolean
        Public Shared SearchPath As FolderLocation

        ' load
        Public Shared Sub Load(appSettings As ApplicationSettings)
            ' The key string is used exactly as written in both Load and Save; changing it in only
            ' one of them would lose the saved value on the next Load.
            SearchEmbedded = appSettings.GetBoolean("MiniLyricsSearchEmbeded")
            SearchDownloaded = appSettings.GetBoolean("MiniLyricsSearchDownloaded")
            SearchPath = appSettings.GetFolderLocation("MiniLyricsSearchPath")
        End Sub

        ' save
        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("MiniLyricsSearchEmbeded", SearchEmbedded)
            writer.WriteValue("MiniLyricsSearchDownloaded", SearchDownloaded)
            writer.WriteFolderLocation("MiniLyricsSearchPath", SearchPath)
        End Sub

    End Class

    Public Class Concerts

        ''' <summary>
        ''' These initial values apply only until Load runs, which replaces both with whatever
        ''' GetString returns for their keys.
        ''' </summary>
        Public Shared Location As String = "2374"
        Public Shared LocationName As String = "Akron, OH US"
        Public Shared ByArtist, RefreshCache As Boolean

        ' load
        Public Shared Sub Load(appSettings As ApplicationSettings)
            Location = appSettings.GetString("ServiceConcertsLocation")
            LocationName = appSettings.GetString("ServiceConcertsLocationName")
            ByArtist = appSettings.GetBoolean("ServiceConcertsByArtist")
            RefreshCache = appSettings.GetBoolean("ServiceConcertsRefreshCache")
        End Sub

        ' save
        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("ServiceConcertsLocation", Location)
            writer.WriteValue("ServiceConcertsLocationName", LocationName)
            writer.WriteValue("ServiceConcertsByArtist", ByArtist)
            writer.WriteValue("ServiceConcertsRefreshCache", RefreshCache)
        End Sub

    End Class

    Public Class UpcomingReleases

        Public Shared SortDescending, FilterArtists As Boolean
        Public Shared DayOffset As Integer

        ' load
        Public Shared Sub Load(appSettings As ApplicationSettings)
            ' The offset is read as an integer and written back unchanged; no range is checked
            ' here.
            DayOffset = appSettings.GetInteger("ServiceUpcomingReleasesDayOffset")
            FilterArtists = appSettings.GetBoolean("ServiceUpcomingReleasesFilterArtists")
            SortDescending = appSettings.GetBoolean("ServiceUpcomingReleasesDescending")
        End Sub

        ' save
        Public Shared Sub Save(writer As XmlStreamWriter)
            writer.WriteValue("ServiceUpcomingReleasesDayOffset", DayOffset)
            writer.WriteValue("ServiceUpcomingReleasesFilterArtists", FilterArtists)
            writer.WriteValue("ServiceUpcomingReleasesDescending", SortDescending)
        End Sub

    End Class

    Public Class CdArtDisplay

        Public Shared Enabled, LaunchOnStartup As Boolean

        ' load
        Public Shared Sub Load(appSettings As ApplicationSettings)
            ' The setting is stored inverted: a stored FormNowPlayingCdArtDisabled of False gives
            ' Enabled = True.
            Enabled = Not appSettings.GetBoolean("FormNowPlayingCdArtDisabled")
            LaunchOnStartup = appSettings.GetBoolean("FormNowPlayingCdArtLaunch")
        End Sub

        ' save
        Public Shared Sub Save(writer As XmlStreamWriter)
            ' Negating again on save keeps the round trip stable: Enabled = True is written as
            ' Disabled = False, which Load turns back into True.
            writer.WriteValue("FormNowPlayingCdArtDisabled", Not Enabled)
            writer.WriteValue("FormNowPlayingCdArtLaunch", LaunchOnStartup)
        End Sub

    End Class

End Class
End Namespace
