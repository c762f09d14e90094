' Exports the library's radio stations to an OPML file and imports stations back from one. Export
' writes one outline element per station and packs nine extra tag values into its category
' attribute as a slash-separated list. Import reads every outline element and unpacks that list
' when it is present. The public ImportOpml reads the chosen file into a string and passes it to
' the private overload, which only fills a list, so stations are saved through TrackLibrary only
' after the whole document has parsed. StationDraft is a separate holder that pairs a MediaFile
' with a URL, local path, status and related fields.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports MusicBee.Media

Public NotInheritable Class OpmlFile
    Public Shared Sub ExportOpml()
        Using dialog As New SaveFileDialog()
            dialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
            dialog.DefaultExt = ".xml"
            dialog.Filter = "OPML Files (*.xml)|*.xml"
            dialog.FilterIndex = 0

            ' Nothing is written unless the user confirms the dialog; FileMode.Create truncates an
            ' existing file of the chosen name.
            If dialog.ShowDialog(Program.GetActiveForm()) = DialogResult.OK Then
                Using fileStream As FileStream = FileServices.FileServices.FileService.OpenStream(CType(dialog.FileName, FilePath2), FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                    Using textWriter As New XmlTextWriter(fileStream, Encoding.UTF8)
                        textWriter.Formatting = Formatting.Indented
                        textWriter.Indentation = 2
                        ' The XML declaration is written by hand as a processing instruction and
                        ' names the same UTF-8 encoding the writer was built with.
                        textWriter.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
                        textWriter.WriteStartElement("opml")
                        textWriter.WriteAttributeString("version", "2.0")

                        'write the head still even though we've nothing serious to put in it
                        textWriter.WriteStartElement("head")
                        textWriter.WriteStartElement("title")
                        textWriter.WriteString("MusicBee Radio Station List")
                        textWriter.WriteEndElement()
                        textWriter.WriteStartElement("dateCreated")
                        ' The "r" format string gives the RFC 1123 date pattern, which is the form
                        ' OPML uses for dateCreated.
                        textWriter.WriteString(Date.Now.ToString("r"))
                        textWriter.WriteEndElement()
                        textWriter.WriteEndElement() 'head

                        'write the body
                        textWriter.WriteStartElement("body")
                        ' Each radio station becomes one outline of type link whose url is the
                        ' station path, which is what the importer requires along with a non-empty
                        ' text attribute.
                        For Each station As MediaFile In AppState.GetFilesOfKind(MediaKind.Radio, False)
                            textWriter.WriteStartElement("outline")
                            textWriter.WriteAttributeString("text", station.GetTagValue(TagCode.Title))
                            textWriter.WriteAttributeString("description", station.GetTagValue(TagCode.Comment))
                            ' Fields are joined with "/" in a fixed order (Genre, FileFormat,
                            ' Bitrate, LastFmScrobble, Encoder, RememberPlaybackPosition,
                            ' Category, Origin, Preference), nine in all, which is the count the
                            ' importer checks for. Genre, Category and Origin have their own
                            ' slashes turned into backslashes so the importer's split on "/" keeps
                            ' them whole; for example, genre "Rock/Pop" goes out as "Rock\Pop" and
                            ' comes back as "Rock/Pop".
                            textWriter.WriteAttributeString("category",
                                station.GetTagValue(TagCode.Genre).Replace("/"c, "\"c) & "/" & station.GetTagValue(TagCode.FileFormat) & "/" & station.Bitrate.ToString & "/" & station.GetTagValue(TagCode.LastFmScrobble) & "/" & station.GetTagValue(TagCode.Encoder) &
                                "/" & station.GetTagValue(TagCode.RememberPlaybackPosition) & "/" & station.GetTagValue(TagCode.Category).Replace("/", "\") & "/" & station.GetTagValue(TagCode.Origin).Replace("/", "\") & "/" & station.Preference.ToString)
                            textWriter.WriteAttributeString("type", "link")
                            textWriter.WriteAttributeString("url", station.Path.ToString)
                            textWriter.WriteEndElement() 'outline
                        Next
                        textWriter.WriteEndElement() 'body

                        textWriter.WriteEndElement() 'opml
                    End Using
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns True only when a file was chosen and parsed. A cancelled dialog returns False
    ''' without a message, and a parse failure shows an error and also returns False.
    ''' </summary>
    Public Shared Function ImportOpml() As Boolean
        Using dialog As New OpenFileDialog()
            dialog.InitialDirectory = FolderPath.GetSpecialFolderPath(Environment.SpecialFolder.MyMusic)
            dialog.DefaultExt = ".xml"
            dialog.CheckPathExists = True
            dialog.Filter = "OPML Files (*.xml)|*.xml|All Files (*.*)|*.*"
            dialog.FilterIndex = 0
            dialog.Title = Localiser.GetText("Main.msg.LoOPfi", "Locate OPML file")

            If dialog.ShowDialog(Program.GetActiveForm()) = DialogResult.OK Then
                Dim opml As String

                ' StreamReader honours a byte order mark and otherwise reads UTF-8; the whole file
                ' is loaded so it can be parsed from a string.
                Using reader As New StreamReader(dialog.FileName)
                    opml = reader.ReadToEnd()
                End Using

                Dim stationsNew As New List(Of MediaFile)
                ' Stations are collected first and saved only after a successful parse, so a file
                ' that fails part-way adds none of the stations read before the failure.
                If Not ImportOpml(opml, stationsNew) Then
                    MessageDialog.ShowError(Localiser.GetText("Main.msg.UtptsOf", "Unable to parse the selected OPML file"))
                    Return False
                Else
                    For Each station As MediaFile In stationsNew
                        TrackLibrary.SaveMetadata(station)
                    Next
                    Return True
                End If
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' Fills stationsNew and returns whether an opml element was seen. Outline elements are taken
    ''' wherever they occur, including nested ones. Outlines read before an XmlException stay in the
    ''' list, but the caller discards it when False comes back.
    ''' </summary>
    Private Shared Function ImportOpml(ByVal opml As String, ByVal stationsNew As List(Of MediaFile)) As Boolean
        Dim station As MediaFile
        Dim parseSucceeded As Boolean = False
        Try
        Using reader As New XmlTextReader(opml, XmlNodeType.Document, Nothing)
            reader.XmlResolver = Nothing ' we dont support hitting the web
            reader.WhitespaceHandling = WhitespaceHandling.None ' ignore formatting
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then
                    Select Case reader.Name.ToLower()
                        Case "opml"
                            ' Only the presence of an opml element marks the text as OPML; a
                            ' well-formed document without one yields False even if it contained
                            ' outlines.
                            parseSucceeded = True
                        Case "outline"
                            station = New MediaFile
                            station.SetTagValue(TagCode.Title, reader.GetAttribute("text"))
                            station.Path = CType(reader.GetAttribute("url"), FilePath2)
                            ' An outline becomes a station only with a non-empty text, a non-empty
                            ' url and a type equal to "link" in any letter case; folder outlines
                            ' without a url are skipped.
                            If Not String.IsNullOrEmpty(station.GetTagValue(TagCode.Title)) AndAlso Not station.Path.IsEmpty() AndAlso String.Compare(reader.GetAttribute("type"), "link", StringComparison.OrdinalIgnoreCase) = 0 Then
                                station.Category = MediaKind.Radio
                                ' Every accepted station gets a duration of -1 and a cached size
                                ' of 0, since no file is read for it.
                                station.Duration = CType(-1, Duration)
                                station.FileSizeCache = 0
                                station.SetTagValue(TagCode.Comment, reader.GetAttribute("description"))
                                Dim encodedData As String = reader.GetAttribute("category")
                                If Not String.IsNullOrEmpty(encodedData) Then
                                    ' Splitting reverses the export. Four fields are enough for
                                    ' Genre through LastFmScrobble, and the rest are read only
                                    ' when at least nine are present, so a list of five to eight
                                    ' fields keeps just the first four.
                                    Dim encodedDataItems As String() = encodedData.Split("/"c)
                                    If encodedDataItems.Length >= 4 Then
                                        station.SetTagValue(TagCode.Genre, encodedDataItems(0).Replace("\"c, "/"c))
                                        station.SetTagValue(TagCode.FileFormat, encodedDataItems(1))
                                        station.Bitrate.SetValue(encodedDataItems(2))
                                        station.SetTagValue(TagCode.LastFmScrobble, encodedDataItems(3))
                                        If encodedDataItems.Length >= 9 Then
                                            station.SetTagValue(TagCode.Encoder, encodedDataItems(4))
                                            station.SetTagValue(TagCode.RememberPlaybackPosition, encodedDataItems(5))
                                            station.SetTagValue(TagCode.Category, encodedDataItems(6).Replace("\"c, "/"c))
                                            station.SetTagValue(TagCode.Origin, encodedDataItems(7).Replace("\"c, "/"c))
                                            Dim preference As String = encodedDataItems(8)
                                            ' If the last field is not a number, TryParse writes 0
                                            ' into Preference.
                                            Integer.TryParse(preference, station.Preference)
                                        End If
                                    End If
                                End If
                                stationsNew.Add(station)
                            End If
                    End Select
                End If
            End While
        End Using
        Catch ex As XmlException
            ' Only XmlException is caught here; any other exception reaches the caller.
            Return False
        End Try
        Return parseSucceeded
    End Function
End Class

''' <summary>
''' Pairs a station with a URL, status, tags, local path, priority and note. The MediaFile
''' constructor copies the station's Path into Url and starts with Flag.None, an empty local path
''' and Level.None, while the parameterless one leaves every field at its default.
''' </summary>
Friend NotInheritable Class StationDraft
    Public Station As MediaFile
    Public Url As FilePath2
    Public Status As Flag
    Public Tags As PathPattern
    Public LocalPath As FilePath2
    Public Priority As Level
    Public Note As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal source As MediaFile)
        Station = source
        Url = source.Path
        Status = Flag.None
        LocalPath = FilePath2.Empty
        Priority = Level.None
    End Sub
End Class
