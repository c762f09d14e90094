' The stand-in's data (WebServicesData/ beside the exe, or --data): tables of tab-separated values whose first
' line names the columns (artists, albums, tracks, users, keys, podcasts, stations, locations,
' events, fingerprints), the lyrics in lyrics/"Artist - Title.txt", the pictures in pictures/ and the files served
' as they are in files/HOST/PATH.
Imports System.IO

Friend NotInheritable Class Catalogue

    Public Shared Artists, Albums, Tracks, Users, Keys, Podcasts, Stations, Locations, Events, Fingerprints As List(Of Dictionary(Of String, String))
    Private Shared folder As String

    Public Shared Sub Load(dataFolder As String)
        folder = dataFolder
        Artists = ReadTable("artists")
        Albums = ReadTable("albums")
        Tracks = ReadTable("tracks")
        Users = ReadTable("users")
        Keys = ReadTable("keys")
        Podcasts = ReadTable("podcasts")
        Stations = ReadTable("stations")
        Locations = ReadTable("locations")
        Events = ReadTable("events")
        Fingerprints = ReadTable("fingerprints")
    End Sub

    Private Shared Function ReadTable(name As String) As List(Of Dictionary(Of String, String))
        Dim rows As New List(Of Dictionary(Of String, String))
        Dim columns As String() = Nothing
        For Each line As String In File.ReadAllLines(Path.Combine(folder, name & ".tsv"))
            If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
            Dim cells As String() = line.Split(ControlChars.Tab)
            If columns Is Nothing Then
                columns = cells
                Continue For
            End If
            Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To columns.Length - 1
                row(columns(i)) = If(i < cells.Length, cells(i).Trim(), "")
            Next
            rows.Add(row)
        Next
        Return rows
    End Function

    ''' <summary>When the table was last changed.</summary>
    Public Shared Function TableDate(name As String) As Date
        Return File.GetLastWriteTimeUtc(Path.Combine(folder, name & ".tsv"))
    End Function

    ''' <summary>The rows whose column holds the value, ignoring case and surrounding spaces.</summary>
    Public Shared Function FindAll(table As List(Of Dictionary(Of String, String)), column As String, value As String) As List(Of Dictionary(Of String, String))
        Dim wanted As String = If(value, "").Trim()
        Return table.FindAll(Function(row) String.Equals(row(column), wanted, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shared Function Find(table As List(Of Dictionary(Of String, String)), column As String, value As String) As Dictionary(Of String, String)
        Return FindAll(table, column, value).FirstOrDefault()
    End Function

    ''' <summary>The key or secret that a service expects in the parameter (keys.tsv).</summary>
    Public Shared Function Key(service As String, parameter As String) As String
        Dim row = Keys.Find(Function(r) r("service") = service AndAlso r("parameter") = parameter)
        Return If(row Is Nothing, Nothing, row("value"))
    End Function

    ''' <summary>The tracks of the artist's album, in disc and track order.</summary>
    Public Shared Function AlbumTracks(album As Dictionary(Of String, String)) As List(Of Dictionary(Of String, String))
        Return Tracks.Where(Function(t) String.Equals(t("artist"), album("artist"), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(t("album"), album("album"), StringComparison.OrdinalIgnoreCase)).
                      OrderBy(Function(t) CInt(t("disc"))).ThenBy(Function(t) CInt(t("track"))).ToList()
    End Function

    ''' <summary>The album a track is on.</summary>
    Public Shared Function AlbumOf(track As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Return Albums.Find(Function(a) String.Equals(a("artist"), track("artist"), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(a("album"), track("album"), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>A track by artist and title, or Nothing.</summary>
    Public Shared Function FindTrack(artist As String, title As String) As Dictionary(Of String, String)
        Return FindAll(Tracks, "artist", artist).Find(Function(t) String.Equals(t("title"), If(title, "").Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>An album by artist (Nothing for any artist) and name, or Nothing.</summary>
    Public Shared Function FindAlbum(artist As String, album As String) As Dictionary(Of String, String)
        Return FindAll(Albums, "album", album).Find(Function(a) artist Is Nothing OrElse String.Equals(a("artist"), artist.Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>A comma-separated list of name:number pairs ("folk:100,acoustic:60"), in its order.</summary>
    Public Shared Function Weighted(cell As String) As List(Of KeyValuePair(Of String, Double))
        Dim result As New List(Of KeyValuePair(Of String, Double))
        For Each item As String In cell.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim colon As Integer = item.LastIndexOf(":"c)
            result.Add(New KeyValuePair(Of String, Double)(item.Substring(0, colon).Trim(), Double.Parse(item.Substring(colon + 1), Globalization.CultureInfo.InvariantCulture)))
        Next
        Return result
    End Function

    ''' <summary>A comma-separated list of names, in its order.</summary>
    Public Shared Function List(cell As String) As String()
        Return cell.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(item) item.Trim()).ToArray()
    End Function

    ''' <summary>The lyrics of the track, or Nothing.</summary>
    Public Shared Function Lyrics(artist As String, title As String) As String
        Dim track = FindTrack(artist, title)
        If track Is Nothing Then Return Nothing
        Dim lyricsPath As String = Path.Combine(folder, "lyrics", track("artist") & " - " & track("title") & ".txt")
        Return If(File.Exists(lyricsPath), File.ReadAllText(lyricsPath).Trim(), Nothing)
    End Function

    ''' <summary>The picture file of that name, or Nothing.</summary>
    Public Shared Function PicturePath(name As String) As String
        Dim picture As String = Path.Combine(folder, "pictures", name & ".jpg")
        Return If(name.Length > 0 AndAlso name.IndexOfAny(Path.GetInvalidFileNameChars()) = -1 AndAlso File.Exists(picture), picture, Nothing)
    End Function

    ''' <summary>A file served as it is from files/HOST/PATH, or Nothing.</summary>
    Public Shared Function ServedFilePath(host As String, urlPath As String) As String
        Dim relative As String = Uri.UnescapeDataString(urlPath).TrimStart("/"c)
        If relative.Length = 0 OrElse relative.Contains("..") Then Return Nothing
        Dim served As String = Path.Combine(folder, "files", host, relative)
        Return If(File.Exists(served), served, Nothing)
    End Function

End Class
