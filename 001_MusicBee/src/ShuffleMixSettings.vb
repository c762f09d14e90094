''' <summary>
''' Adds shuffle-mix options to SmartPlaylist2. On read, MinimumArtistGap falls back to 0 when its
''' value isn't an integer, and ShuffleEntireMix is true only for a case-insensitive "true". On
''' write, the gap is always written, but ShuffleEntireMix only when it is true, so a missing value
''' reads back as false. PrimaryItems and SecondaryItems are not persisted here.
''' </summary>
Friend NotInheritable Class ShuffleMixSettings
    Inherits SmartPlaylist2

    Public ShuffleEntireMix As Boolean
    Public MinimumArtistGap As Integer
    Public PrimaryItems As List(Of MediaFile)
    Public SecondaryItems As List(Of MediaFile)

    Public Sub New()
    End Sub

    Public Sub New(path As FilePath2)
        MyBase.New(path)
    End Sub

    Protected Overrides Sub OnSettingsRead(xmlSettings As LookupRecord)
        If Not Integer.TryParse(xmlSettings.FindValue("MinimumArtistGap"), MinimumArtistGap) Then MinimumArtistGap = 0
        ShuffleEntireMix = (String.Compare(xmlSettings.FindValue("ShuffleEntireMix"), "true", StringComparison.OrdinalIgnoreCase) = 0)
    End Sub

    Protected Overrides Sub OnSettingsWrite(writer As Xml.XmlTextWriter)
        writer.WriteAttributeString("MinimumArtistGap", Me.MinimumArtistGap.ToString())
        If ShuffleEntireMix Then writer.WriteAttributeString("ShuffleEntireMix", Me.ShuffleEntireMix.ToString())
    End Sub
End Class
