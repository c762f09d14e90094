''' <summary>
''' Loads and saves four groups of plugin settings. Each group is a nested class of shared fields
''' with its own Load and Save. LoadSettings and SaveSettings call the groups in the same order.
''' Each group reads and writes the same element names, so saving and then loading restores the same
''' values. The fields are shared, so these values are global to the process.
''' </summary>
Friend NotInheritable Class PluginSettings

    Public Shared Sub LoadSettings(ByVal reader As SettingsReader)
        LastFmSettings.Load(reader)
        CdArtSettings.Load(reader)
        UpcomingReleasesSettings.Load(reader)
        MiniLyricsSettings.Load(reader)
    End Sub

    Public Shared Sub SaveSettings(ByVal writer As XmlSettingsWriter)
        LastFmSettings.Save(writer)
        CdArtSettings.Save(writer)
        UpcomingReleasesSettings.Save(writer)
        MiniLyricsSettings.Save(writer)
    End Sub


    Public NotInheritable Class CdArtSettings
        Public Shared CdArtDisabled As Boolean
        Public Shared CdArtLaunch As Boolean

        Public Shared Sub Load(ByVal reader As SettingsReader)
            ' Stored inverted: the element holds the opposite of CdArtDisabled. Load negates what
            ' it reads and Save negates it again, so the two stay in step; changing only one side
            ' would flip the setting on every restart.
            CdArtDisabled = Not reader.zny("FormNowPlayingCdArtDisabled")
            CdArtLaunch = reader.zny("FormNowPlayingCdArtLaunch")
        End Sub

        Public Shared Sub Save(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("FormNowPlayingCdArtDisabled", Not CdArtDisabled)
            writer.WriteElement("FormNowPlayingCdArtLaunch", CdArtLaunch)
        End Sub
    End Class


    Public NotInheritable Class MiniLyricsSettings
        Public Shared SearchDownloaded As Boolean
        Public Shared SearchEmbedded As Boolean
        Public Shared SearchPath As FolderPath

        Public Shared Sub Load(ByVal reader As SettingsReader)
            ' The element name is spelt "Embeded" in both Load and Save. Changing the spelling on
            ' one side alone would stop the value from loading.
            SearchEmbedded = reader.zny("MiniLyricsSearchEmbeded")
            SearchDownloaded = reader.zny("MiniLyricsSearchDownloaded")
            ' Unlike the flags, the path is read with zoh and saved with WriteOptionalValue.
            SearchPath = reader.zoh("MiniLyricsSearchPath")
        End Sub

        Public Shared Sub Save(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("MiniLyricsSearchEmbeded", SearchEmbedded)
            writer.WriteElement("MiniLyricsSearchDownloaded", SearchDownloaded)
            writer.WriteOptionalValue("MiniLyricsSearchPath", SearchPath)
        End Sub
    End Class


    Public NotInheritable Class UpcomingReleasesSettings
        Public Shared Descending As Boolean
        Public Shared DayOffset As Integer
        Public Shared FilterArtists As Boolean

        Public Shared Sub Load(ByVal reader As SettingsReader)
            ' The only integer in these groups, read with zob rather than zny.
            DayOffset = reader.zob("ServiceUpcomingReleasesDayOffset")
            FilterArtists = reader.zny("ServiceUpcomingReleasesFilterArtists")
            Descending = reader.zny("ServiceUpcomingReleasesDescending")
        End Sub

        Public Shared Sub Save(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("ServiceUpcomingReleasesDayOffset", DayOffset)
            writer.WriteElement("ServiceUpcomingReleasesFilterArtists", FilterArtists)
            writer.WriteElement("ServiceUpcomingReleasesDescending", Descending)
        End Sub
    End Class


    Public NotInheritable Class LastFmSettings
        Public Shared SyncLovedTracks As Boolean
        Public Shared SyncPlayCount As Boolean

        Public Shared Sub Load(ByVal reader As SettingsReader)
            SyncLovedTracks = reader.zny("WebLastFmSyncLovedTracks")
            SyncPlayCount = reader.zny("WebLastFmSyncPlayCount")
        End Sub

        Public Shared Sub Save(ByVal writer As XmlSettingsWriter)
            writer.WriteElement("WebLastFmSyncLovedTracks", SyncLovedTracks)
            writer.WriteElement("WebLastFmSyncPlayCount", SyncPlayCount)
        End Sub
    End Class

End Class
