' Exports the library's radio stations to an OPML file and imports them back. Each station becomes
' an outline element whose text, description and url attributes carry title, comment and address,
' while nine further fields are packed into the category attribute, separated by '/'. Import reads
' the chosen file into a string, TryParse rebuilds MediaFile entries from the outlines, and the
' cache is updated only when parsing succeeds.
Imports System.IO
Imports System.Text
Namespace Media
    Public Class RadioStationHelper

        Public Shared Sub ExportStations()
            Using ofd As New SaveFileDialog
                ofd.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
                ofd.DefaultExt = ".xml"
                ofd.Filter = "OPML Files (*.xml)|*.xml"
                ofd.FilterIndex = 0

                ' Nothing is written unless the user confirms; FileMode.Create overwrites an
                ' existing file.
                If ofd.ShowDialog(MusicBee.MusicBeeApplication.ActiveWindow) = DialogResult.OK Then
                    Using stream As FileStream = Win32.NativeIO.File.OpenWriteStream(New Url(ofd.FileName), FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
                        Using writer As New Xml.XmlTextWriter(stream, System.Text.Encoding.UTF8)
                            writer.Formatting = Xml.Formatting.Indented
                            writer.Indentation = 2
                            ' The declaration is written as a processing instruction ahead of the
                            ' root opml element.
                            writer.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
                            writer.WriteStartElement("opml")
                            writer.WriteAttributeString("version", "2.0")
                            writer.WriteStartElement("head")
                            writer.WriteStartElement("title")
                            writer.WriteString("MusicBee Radio Station List")
                            writer.WriteEndElement()
                            writer.WriteStartElement("dateCreated")
                            ' The "r" format gives an RFC 1123 timestamp of the UTC time.
                            writer.WriteString(DateTime.UtcNow.ToString("r"))
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                            writer.WriteStartElement("body")
                            For Each mf As MediaFile In Library.GetFiles(MediaCategory.Radio, False)
                                writer.WriteStartElement("outline")
                                writer.WriteAttributeString("text", mf(TagCode.Title))
                                writer.WriteAttributeString("description", mf(TagCode.Comment))
                                ' Field order is genre, format, bitrate, LastFmScrobble, Encoder,
                                ' RememberPlaybackPosition, category, origin, rating; '/' inside
                                ' genre, category and origin becomes '\' so the import split keeps
                                ' nine parts, and TryParse turns it back.
                                writer.WriteAttributeString("category", String.Concat(mf(TagCode.Genre).Replace("/"c, "\"c), "/", mf(TagCode.FileFormat), "/", mf.Bitrate.ToString(), "/", mf(TagCode.LastFmScrobble), "/", mf(TagCode.Encoder), "/", mf(TagCode.RememberPlaybackPosition), "/", mf(TagCode.Category).Replace("/"c, "\"c), "/", mf(TagCode.Origin).Replace("/"c, "\"c), "/", mf.Rating.ToString()))
                                writer.WriteAttributeString("type", "link")
                                writer.WriteAttributeString("url", mf.Url.ToString())
                                writer.WriteEndElement()
                            Next
                            writer.WriteEndElement()
                            writer.WriteEndElement()
                        End Using
                    End Using
                End If
            End Using
        End Sub

        Public Shared Function ImportStations() As Boolean
            Using ofd As New OpenFileDialog
                ofd.InitialDirectory = FolderLocation.GetSpecialFolder(Environment.SpecialFolder.MyMusic)
                ofd.DefaultExt = ".xml"
                ofd.CheckPathExists = True
                ofd.Filter = "OPML Files (*.xml)|*.xml|All Files (*.*)|*.*"
                ofd.FilterIndex = 0
                ofd.Title = Localisation.GetTranslation("Main.msg.LoOPfi", "Locate OPML file")

                If ofd.ShowDialog(MusicBee.MusicBeeApplication.ActiveWindow) = DialogResult.OK Then
                    Dim xmlString As String
                    ' The whole file is read before parsing; a read failure is not caught here.
                    Using reader As New StreamReader(ofd.FileName)
                        xmlString = reader.ReadToEnd()
                    End Using

                    Dim stations As New List(Of MediaFile)
                    ' A parse failure shows an error and returns False without touching the cache.
                    If Not TryParse(xmlString, stations) Then
                        MusicBee.Controls.ConfirmationDialog.ShowError(Localisation.GetTranslation("Main.msg.UtptsOf", "Unable to parse the selected OPML file"))
                        Return False
                    End If

                    ' Every parsed station is passed to the cache in one call.
                    FileManager.UpdateCache(stations)

                    Return True
                End If
            End Using

            Return False
        End Function

        ''' <summary>
        ''' Fills stations from outline elements and returns whether an opml element was seen.
        ''' Outlines count at any depth, before or after the opml element; stations added before an
        ''' XmlException stay in the list, but the caller discards them when False comes back.
        ''' </summary>
        Private Shared Function TryParse(ByVal xmlString As String, ByVal stations As List(Of MediaFile)) As Boolean
            Dim opmlFound As Boolean = False
            Try
            Using reader As New Xml.XmlTextReader(xmlString, Xml.XmlNodeType.Document, Nothing)
                ' Disables resolving external resources such as DTDs referenced by the file.
                reader.XmlResolver = Nothing
                reader.WhitespaceHandling = Xml.WhitespaceHandling.None

                While reader.Read()
                    If reader.NodeType <> Xml.XmlNodeType.Element Then Continue While

                    ' Names are compared in lower case, so OPML or Outline also match.
                    Select Case reader.Name.ToLower()
                        Case "opml"
                            opmlFound = True
                            Continue While
                        Case "outline"

                        Case Else
                            Continue While
                    End Select

                    Dim mf As New MediaFile
                    mf(TagCode.Title) = reader.GetAttribute("text")
                    mf.Url = reader.GetAttribute("url")
                    ' Only outlines with a title, a url and type "link" in any case become
                    ' stations; others are skipped.
                    If Not String.IsNullOrEmpty(mf(TagCode.Title)) AndAlso Not mf.Url.IsEmpty AndAlso String.Compare(reader.GetAttribute("type"), "link", StringComparison.OrdinalIgnoreCase) = 0 Then
                        mf.Category = MediaCategory.Radio
                        mf.Duration = -1
                        mf.FileSize = 0
                        mf(TagCode.Comment) = reader.GetAttribute("description")
                        Dim category As String = reader.GetAttribute("category")
                        If Not String.IsNullOrEmpty(category) Then
                            Dim categoryComponents As String() = category.Split(New Char() {"/"c})
                            ' Fewer than four parts ignores the category; four to eight fill only
                            ' the first four fields, nine or more fill all. Example: a first part
                            ' "Jazz\Blues" restores the genre as "Jazz/Blues".
                            If categoryComponents.Length >= 4 Then
                                mf(TagCode.Genre) = categoryComponents(0).Replace("\"c, "/"c)
                                mf(TagCode.FileFormat) = categoryComponents(1)
                                mf.Bitrate.TryParse(categoryComponents(2))
                                mf(TagCode.LastFmScrobble) = categoryComponents(3)
                                If categoryComponents.Length >= 9 Then
                                    mf(TagCode.Encoder) = categoryComponents(4)
                                    mf(TagCode.RememberPlaybackPosition) = categoryComponents(5)
                                    mf(TagCode.Category) = categoryComponents(6).Replace("\"c, "/"c)
                                    mf(TagCode.Origin) = categoryComponents(7).Replace("\"c, "/"c)
                                    ' Int32.TryParse sets Rating to 0 when the text is not a
                                    ' number.
                                    Int32.TryParse(categoryComponents(8), mf.Rating)
                                End If
                            End If
                        End If

                        stations.Add(mf)
                    End If
                End While
            End Using
            Catch ex As Xml.XmlException
                Return False
            End Try
            ' True whenever an opml element was seen, even with no usable outlines. Malformed XML
            ' returns False.
            Return opmlFound
        End Function
    End Class
End Namespace
