Imports System.IO
Imports System.Xml

Namespace Media

  ''' <summary>
  ''' A picture from iTunes' artwork cache (an .itc file): the image data of its first item.
  ''' </summary>
  Friend NotInheritable Class ItcImageFile
    ''' <summary>
    ''' The image bytes lifted out of the cache file, filed as an album cover.
    ''' </summary>
    Public ReadOnly Picture As Picture

    Public Sub New(ByVal picture As Picture)
      Me.Picture = picture
    End Sub
  End Class

  Partial Class Library

    Partial Public Class Import

      ''' <summary>
      ''' The artwork cache files (.itc) in the "Album Artwork" folder beside the iTunes library
      ''' file.
      ''' </summary>
      Private Shared Function GetItcArtworkUrls(ByVal itunesUrl As Url) As List(Of Url)
        Dim urls As New List(Of Url)
        ' The folder is looked up next to the library file: C:\iTunes\iTunes Library.xml gives
        ' C:\iTunes\Album Artwork.
        Dim folder As String = Path.Combine(Path.GetDirectoryName(itunesUrl.Location), "Album Artwork")
        ' With no such folder the result is an empty list rather than an error.
        If Directory.Exists(folder) Then
          ' The pattern takes any extension that starts with itc, searched through every
          ' sub-folder of the cache.
          For Each file As String In Directory.GetFiles(folder, "*.itc*", SearchOption.AllDirectories)
            urls.Add(New Url(file))
          Next
        End If
        Return urls
      End Function

      ''' <summary>
      ''' Reads an .itc file: a series of atoms (a 4 byte big-endian size, then a 4 letter type);
      ''' the image of the first "item" atom starts at its PNG or JPEG signature and runs to the
      ''' atom's end.
      ''' </summary>
      Private Shared Function GetItcArtworkFile(ByVal url As Url) As ItcImageFile
        ' The whole file is read at once. Read errors go to the caller.
        Dim bytes As Byte() = IO.File.ReadAllBytes(url.Location)
        Dim position As Integer = 0
        ' Each pass needs a full 8 byte header. A shorter tail ends the scan.
        Do While position + 8 <= bytes.Length
          ' Big-endian size: bytes 00 00 01 20 give 288. A first byte of 80 hex or more makes the
          ' Integer negative, which the next check rejects.
          Dim size As Integer = (CInt(bytes(position)) << 24) Or (CInt(bytes(position + 1)) << 16) Or (CInt(bytes(position + 2)) << 8) Or bytes(position + 3)
          ' A size under 8 would never move position forward, and one running past the end would
          ' read outside the array, so either one stops the scan.
          If size < 8 OrElse position + size > bytes.Length Then Exit Do
          ' The atom type is the 4 ASCII characters that follow the size.
          If Text.Encoding.ASCII.GetString(bytes, position + 4, 4) = "item" Then
            ' The search starts after the 8 byte header and stops 4 bytes short of the atom's end,
            ' so the 4 bytes read from start always lie inside the atom.
            For start As Integer = position + 8 To position + size - 4
              Dim isPng As Boolean = bytes(start) = &H89 AndAlso bytes(start + 1) = &H50 AndAlso bytes(start + 2) = &H4E AndAlso bytes(start + 3) = &H47
              Dim isJpeg As Boolean = bytes(start) = &HFF AndAlso bytes(start + 1) = &HD8 AndAlso bytes(start + 2) = &HFF
              If isPng OrElse isJpeg Then
                ' The upper bound is length - 1. With the atom at 0, a size of 288 and a signature
                ' at 40, data gets 288 - 40 = 248 bytes, everything from the signature to the
                ' atom's end.
                Dim data(position + size - start - 1) As Byte
                Array.Copy(bytes, start, data, 0, data.Length)
                Return New ItcImageFile(New Picture(PictureCategory.AlbumCover, New BufferedData(data)))
              End If
            Next
          End If
          ' An atom that is not "item", or an item with no signature, is skipped whole.
          position += size
        Loop
        ' Reached when the atoms run out, or a bad size stops the scan, before any image is found.
        Throw New InvalidDataException("No image in '" & url.Location & "'")
      End Function

      ''' <summary>
      ''' Reads the iTunes library file (a property list): its tracks, with their tags, counters,
      ''' rating and dates, and its playlists of tracks (smart and folder playlists excepted).
      ''' Each track's FileTempId is its artwork cache name (library id-track id).
      ''' </summary>
      Private Shared Sub GetItunesMediaLibrary(ByVal itunesUrl As Url, ByRef files As List(Of MediaFile), ByRef playlists As List(Of PlaylistInfo))
        ' Both out-lists are made fresh, so the caller gets empty lists, not Nothing, when the
        ' file has no tracks or playlists.
        files = New List(Of MediaFile)
        playlists = New List(Of PlaylistInfo)
        ' With no resolver and DtdProcessing.Ignore, the plist's DOCTYPE and its external DTD are
        ' neither processed nor fetched.
        Dim document As New XmlDocument With {.XmlResolver = Nothing}
        Using reader As XmlReader = XmlReader.Create(itunesUrl.Location, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
          document.Load(reader)
        End Using
        ' A missing top dict gives an empty dictionary, and the file then yields no tracks and no
        ' playlists.
        Dim root As Dictionary(Of String, XmlNode) = ReadDict(document.SelectSingleNode("/plist/dict"))
        Dim libraryId As String = GetText(root, "Library Persistent ID")
        Dim tracksById As New Dictionary(Of String, MediaFile)
        Dim tracks As XmlNode = Nothing
        If root.TryGetValue("Tracks", tracks) Then
          ' Each track is a key element followed by its dict, so half the child count is the track
          ' total reported to the progress event.
          Dim count As Integer = tracks.ChildNodes.Count \ 2
          For Each entry As KeyValuePair(Of String, XmlNode) In ReadDict(tracks)
            Dim track As Dictionary(Of String, XmlNode) = ReadDict(entry.Value)
            Dim location As String = GetText(track, "Location")
            ' A track without a Location has no file to point at. It is left out, and so are its
            ' playlist entries, since it never enters tracksById.
            If String.IsNullOrEmpty(location) Then Continue For
            Dim fileUrl As Url = ToUrl(location)
            ' Progress is raised before the track is added, so the index is the number of tracks
            ' read so far.
            RaiseEvent ReadFile(fileUrl, files.Count, count)
            Dim file As New MediaFile() With {.Url = fileUrl, .Status = MediaFileStatus.Opened}
            ' GetText gives "" for a missing key, so each of these tags is set, left empty when
            ' the track lacks it.
            file(TagCode.Title) = GetText(track, "Name")
            file(TagCode.Artist) = GetText(track, "Artist")
            file(TagCode.AlbumArtistTagged) = GetText(track, "Album Artist")
            file(TagCode.Album) = GetText(track, "Album")
            file(TagCode.Genre) = GetText(track, "Genre")
            file(TagCode.Composer) = GetText(track, "Composer")
            file(TagCode.Comment) = GetText(track, "Comments")
            file(TagCode.Grouping) = GetText(track, "Grouping")
            file(TagCode.Year) = GetText(track, "Year")
            file(TagCode.TrackNo) = GetText(track, "Track Number")
            file(TagCode.TrackCount) = GetText(track, "Track Count")
            file(TagCode.DiscNo) = GetText(track, "Disc Number")
            file(TagCode.DiscCount) = GetText(track, "Disc Count")
            ' Plist booleans are empty elements. GetText returns their element name, so "true"
            ' here means a <true/> value.
            If GetText(track, "Compilation") = "true" Then file.IsCompilation = True
            Dim number As Long
            ' Missing or non-numeric values fail TryParse and leave the file's field as it was.
            ' Total Time is handed to Duration unchanged.
            If Long.TryParse(GetText(track, "Total Time"), number) Then file.Duration = New Duration(number)
            If Long.TryParse(GetText(track, "Size"), number) Then file.FileSizeInBytes = number
            ' Counters are clamped to the UShort range: a play count of 70000 becomes 65535.
            If Long.TryParse(GetText(track, "Play Count"), number) Then file.PlayCount = CUShort(Math.Min(number, UShort.MaxValue))
            If Long.TryParse(GetText(track, "Skip Count"), number) Then file.SkipCount = CUShort(Math.Min(number, UShort.MaxValue))
            ' A rating flagged as computed is not taken as the track's own rating.
            If Long.TryParse(GetText(track, "Rating"), number) AndAlso GetText(track, "Rating Computed") <> "true" Then file.Rating = CInt(number)
            Dim dateValue As Date
            ' The plist dates are UTC text ending in Z. AdjustToUniversal keeps them in UTC rather
            ' than converting them to local time.
            If Date.TryParse(GetText(track, "Play Date UTC"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, dateValue) Then file.DateLastPlayed = dateValue
            If Date.TryParse(GetText(track, "Date Added"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, dateValue) Then
              file.DateAdded = dateValue
              file.DateAddedResetAllowed = False
            End If
            Dim persistentId As String = GetText(track, "Persistent ID")
            ' A library id of AB and a persistent id of CD give AB-CD. A track without a
            ' persistent id keeps no temp id.
            If Not String.IsNullOrEmpty(persistentId) Then file(TagCode.FileTempId) = libraryId & "-" & persistentId
            files.Add(file)
            ' Keyed by the Track ID text, which is the same text that playlist items carry, so the
            ' lookup below parses no numbers. A repeated ID replaces the earlier entry in this
            ' map, but both tracks stay in files.
            tracksById(GetText(track, "Track ID")) = file
          Next
        End If
        Dim lists As XmlNode = Nothing
        If root.TryGetValue("Playlists", lists) Then
          ' Only dict children are playlists. Other nodes in the array are passed over.
          For Each list As XmlNode In lists.SelectNodes("dict")
            Dim playlist As Dictionary(Of String, XmlNode) = ReadDict(list)
            ' Each of these keys excludes the playlist by its mere presence, whatever its value.
            If playlist.ContainsKey("Master") OrElse playlist.ContainsKey("Distinguished Kind") OrElse playlist.ContainsKey("Smart Info") OrElse playlist.ContainsKey("Folder") Then Continue For
            Dim items As XmlNode = Nothing
            ' A playlist without an items array is skipped rather than added empty.
            If Not playlist.TryGetValue("Playlist Items", items) Then Continue For
            Dim playlistFiles As New List(Of MediaFile)
            For Each item As XmlNode In items.SelectNodes("dict")
              Dim file As MediaFile = Nothing
              ' Items whose track was skipped or is unknown are dropped. The order of the rest is
              ' kept.
              If tracksById.TryGetValue(GetText(ReadDict(item), "Track ID"), file) Then playlistFiles.Add(file)
            Next
            ' The playlist's name goes through FileLocation.GetLocalFilename before it names the
            ' new static playlist.
            Dim staticPlaylist As New StaticPlaylist(FileLocation.GetLocalFilename(GetText(playlist, "Name")))
            staticPlaylist.AddFiles(playlistFiles)
            playlists.Add(staticPlaylist)
          Next
        End If
        ' A last report with Url.Empty, and an index equal to the total, marks the end of reading.
        RaiseEvent ReadFile(Url.Empty, files.Count, files.Count)
      End Sub

      ''' <summary>
      ''' A property list dictionary: each key element followed by its value element.
      ''' </summary>
      Private Shared Function ReadDict(ByVal dict As XmlNode) As Dictionary(Of String, XmlNode)
        ' Ordinal comparison, so keys must match exactly, case included.
        Dim values As New Dictionary(Of String, XmlNode)(StringComparer.Ordinal)
        ' Nothing gives an empty dictionary, so callers can look up keys without a null check.
        If dict Is Nothing Then Return values
        Dim key As String = Nothing
        For Each node As XmlNode In dict.ChildNodes
          ' Text, whitespace and comment nodes are skipped. Only elements pair up.
          If node.NodeType <> XmlNodeType.Element Then Continue For
          If node.Name = "key" Then
            key = node.InnerText
          ElseIf key IsNot Nothing Then
            ' A value element pairs with the key just before it. A repeated key keeps its last
            ' value, and a value with no key before it is ignored.
            values(key) = node
            key = Nothing
          End If
        Next
        Return values
      End Function

      Private Shared Function GetText(ByVal dict As Dictionary(Of String, XmlNode), ByVal key As String) As String
        Dim node As XmlNode = Nothing
        ' A missing key gives "", which every TryParse and comparison in the reader treats as
        ' absent.
        If Not dict.TryGetValue(key, node) Then Return ""
        If node.Name = "true" OrElse node.Name = "false" Then Return node.Name
        Return node.InnerText
      End Function

      ''' <summary>
      ''' A file url of the library file (file://localhost/C:/Music/a.mp3) as a path.
      ''' </summary>
      Private Shared Function ToUrl(ByVal location As String) As Url
        Dim uri As Uri = Nothing
        If Uri.TryCreate(location, UriKind.Absolute, uri) AndAlso uri.IsFile Then Return New Url(Win32.NativeIO.FromSystemPath(uri.LocalPath))
        ' Anything that is not an absolute file URI is only unescaped, so %20 becomes a space.
        Return New Url(Uri.UnescapeDataString(location))
      End Function

    End Class

    ''' <summary>
    ''' Writes the library for programs that read iTunes' library file: "iTunes Music Library.xml"
    ''' in the library folder, with the music files and the static playlists.
    ''' </summary>
    Friend NotInheritable Class Export

      Private Sub New()
      End Sub

      Public Shared Sub SaveItunesXmlFile()
        Dim target As String = Path.Combine(Library.RootFolderPath.Location, "iTunes Music Library.xml")
        ' Ids are handed out per url, compared ignoring case, so a url listed twice gets one track
        ' entry and one id.
        Dim ids As New Dictionary(Of Url, Integer)(UrlComparer.OrdinalIgnoreCase)
        Dim settings As New XmlWriterSettings With {.Indent = True, .Encoding = New Text.UTF8Encoding(False)}
        ' The writer targets a .tmp file. The existing library file is replaced only after the
        ' writer has closed without an exception.
        Using writer As XmlWriter = XmlWriter.Create(target & ".tmp", settings)
          writer.WriteStartDocument()
          ' The standard property-list DOCTYPE, written as text. Nothing is fetched when writing.
          writer.WriteDocType("plist", "-//Apple Computer//DTD PLIST 1.0//EN", "http://www.apple.com/DTDs/PropertyList-1.0.dtd", Nothing)
          writer.WriteStartElement("plist")
          writer.WriteAttributeString("version", "1.0")
          writer.WriteStartElement("dict")
          WriteValue(writer, "Major Version", 1)
          WriteValue(writer, "Minor Version", 1)
          ' The primary music folder is written as a file url, in the same form as each track's
          ' Location.
          WriteValue(writer, "Music Folder", ToLocation(CStr(Library.PrimaryRootFolder(MediaCategory.Music))))
          writer.WriteElementString("key", "Tracks")
          writer.WriteStartElement("dict")
          For Each file As MediaFile In FileManager.GetLibraryFiles(MediaCategory.Music, False)
            If ids.ContainsKey(file.Url) Then Continue For
            ' Ids run from 1 upward in the order the library yields its files.
            Dim id As Integer = ids.Count + 1
            ids(file.Url) = id
            writer.WriteElementString("key", id.ToString())
            writer.WriteStartElement("dict")
            WriteValue(writer, "Track ID", id)
            WriteValue(writer, "Name", file(TagCode.Title))
            WriteValue(writer, "Artist", file(TagCode.Artist))
            WriteValue(writer, "Album Artist", file(TagCode.AlbumArtist))
            WriteValue(writer, "Album", file(TagCode.Album))
            WriteValue(writer, "Genre", file(TagCode.Genre))
            WriteValue(writer, "Composer", file(TagCode.Composer))
            WriteNumber(writer, "Year", file(TagCode.YearOnly))
            WriteNumber(writer, "Track Number", file(TagCode.TrackNo))
            WriteNumber(writer, "Disc Number", file(TagCode.DiscNo))
            WriteValue(writer, "Total Time", file.Duration.MilliSeconds)
            WriteValue(writer, "Size", file.FileSizeInBytes)
            WriteValue(writer, "Play Count", file.PlayCount)
            WriteValue(writer, "Skip Count", file.SkipCount)
            ' A negative rating means unrated, so no Rating key is written.
            If file.Rating >= 0 Then WriteValue(writer, "Rating", file.Rating)
            ' Nothing for a Date is its default value, so a file with no such date gets no date
            ' key.
            If file.DateLastPlayed <> Nothing Then WriteDate(writer, "Play Date UTC", file.DateLastPlayed)
            If file.DateAdded <> Nothing Then WriteDate(writer, "Date Added", file.DateAdded)
            WriteValue(writer, "Location", ToLocation(file.Url.Location))
            writer.WriteEndElement()
          Next
          writer.WriteEndElement()
          writer.WriteElementString("key", "Playlists")
          writer.WriteStartElement("array")
          For Each playlist As PlaylistInfo In Playlists.GetPlaylists()
            ' Smart and radio playlists are left out. Every other playlist is written as a plain
            ' list of track ids.
            If TypeOf playlist Is SmartPlaylist OrElse TypeOf playlist Is RadioPlaylist Then Continue For
            writer.WriteStartElement("dict")
            WriteValue(writer, "Name", playlist.ToString())
            writer.WriteElementString("key", "Playlist Items")
            writer.WriteStartElement("array")
            For Each url As Url In playlist.GetLinks()
              Dim id As Integer
              ' Links to files that got no id above, meaning they are not among the exported
              ' tracks, are left out of the playlist.
              If Not ids.TryGetValue(url, id) Then Continue For
              writer.WriteStartElement("dict")
              WriteValue(writer, "Track ID", id)
              writer.WriteEndElement()
            Next
            writer.WriteEndElement()
            writer.WriteEndElement()
          Next
          writer.WriteEndElement()
          writer.WriteEndElement()
          writer.WriteEndElement()
        End Using
        ' File.Move does not overwrite, so any old file is deleted first.
        If IO.File.Exists(target) Then IO.File.Delete(target)
        IO.File.Move(target & ".tmp", target)
      End Sub

      Private Shared Function ToLocation(ByVal path As String) As String
        If String.IsNullOrEmpty(path) Then Return ""
        Return "file://localhost/" & Uri.EscapeUriString(path.Replace("\"c, "/"c).TrimStart("/"c))
      End Function

      Private Shared Sub WriteValue(ByVal writer As XmlWriter, ByVal key As String, ByVal value As String)
        ' Empty text writes neither a key nor a value, so no track dict holds empty entries.
        If String.IsNullOrEmpty(value) Then Return
        writer.WriteElementString("key", key)
        writer.WriteElementString("string", value)
      End Sub

      Private Shared Sub WriteValue(ByVal writer As XmlWriter, ByVal key As String, ByVal value As Long)
        writer.WriteElementString("key", key)
        ' The invariant culture keeps the digits free of culture-specific formatting.
        writer.WriteElementString("integer", value.ToString(Globalization.CultureInfo.InvariantCulture))
      End Sub

      Private Shared Sub WriteNumber(ByVal writer As XmlWriter, ByVal key As String, ByVal value As String)
        Dim number As Long
        ' Text that is not a whole number, such as an empty tag, writes nothing.
        If Long.TryParse(value, number) Then WriteValue(writer, key, number)
      End Sub

      Private Shared Sub WriteDate(ByVal writer As XmlWriter, ByVal key As String, ByVal value As Date)
        writer.WriteElementString("key", key)
        ' Converted to UTC and written with a trailing Z, the form the importer's Date.TryParse
        ' reads back as UTC.
        writer.WriteElementString("date", value.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Globalization.CultureInfo.InvariantCulture))
      End Sub

    End Class

  End Class

End Namespace
