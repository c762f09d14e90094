' Queries online music metadata and lyrics services over HTTP and turns their XML replies into tag
' results. For MusicBrainz, RequestXml spaces and retries calls, and ParseReleases walks a search
' reply with nested subtree readers. It builds one RequestResponse per medium, or per release when
' discs are consolidated, and lists albums before other release types. Each lyrics class fetches
' one XML reply and returns the first lyrics text it finds, or Nothing. AcoustIdApi fingerprints a
' local file with an external tool and looks up its title and artist. The iTunesStore part holds
' shared lookup caches and resolves an artist id.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml

Namespace Media
Partial Class WebServices

	'#################################################################################################################################################
#Region "MusicBrainz Web API"

	Partial Friend Class MusicBrainzWebApi

		''' <summary>
		''' Plain data holder for one release's identifiers, disc number, tag and track list.
		''' </summary>
		Private Class Release
			Public ReleaseId, ReleaseType, ArtistId, ArtistName, FirstReleaseDate, ReleaseTitle As String
			Public DiscNo As Integer
			Public Tag As String
			Public Tracks As List(Of String)
		End Class

		''' <summary>
		''' Plain data holder for one track and the release it appears on, including its disc and
		''' track position.
		''' </summary>
		Private Class TrackRelease
			Public TrackId, ArtistId, ArtistName, ReleaseId, ReleaseTitle, ReleaseYear, ReleaseType As String
			Public DiscNo, TotalTracks, TrackNo As Integer
			Public TrackTitle As String
		End Class

		''' <summary>
		''' Sorts album tracks ascending by TrackNo; for tracks 3 and 7 the subtraction gives -4, so
		''' track 3 comes first.
		''' </summary>
		Friend Class AlbumTrackComparer
			Implements IComparer(Of AlbumTrack)
			Public Function Compare(ByVal track1 As AlbumTrack, ByVal track2 As AlbumTrack) As Integer Implements IComparer(Of AlbumTrack).Compare
				Return track1.TrackNo - track2.TrackNo
			End Function
		End Class

		''' <summary>
		''' discNo &lt;= 0 keeps every medium, otherwise only the medium whose position equals
		''' discNo. trackOrientedResults decides whether Artist or AlbumArtist is always filled.
		''' consolidateDiscs lets only the first medium of each release produce a response. Title,
		''' length and artist read from elements outside any release are copied into every response
		''' built after them.
		''' </summary>
		Private Shared Function ParseReleases(ByVal xml As String, ByVal discNo As Integer, ByVal trackOrientedResults As Boolean, ByVal consolidateDiscs As Boolean) As List(Of RequestResponse)
			' Declared outside the loops and cleared at the start of each track, so one track's
			' length never leaks into the next.
			Dim releaseTrackLength As String = Nothing
			Dim releases = New List(Of RequestResponse)
			Dim singles = New List(Of RequestResponse)
			Using xmlReader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
				xmlReader.WhitespaceHandling = WhitespaceHandling.None

				' These hold recording-level values from the outer Select below and keep their
				' values across all later releases.
				Dim artist = ""
				Dim title = ""
				Dim length = ""
				While xmlReader.Read()
					If xmlReader.NodeType = XmlNodeType.Element AndAlso xmlReader.Name = "release" Then
						' releases holds only album-type results, so this cut-off applies only
						' once a full album match exists. A scored release below 100 then ends the
						' whole parse, and lower-ranked matches are dropped.
						If releases.Count > 0 _
							AndAlso xmlReader.GetAttribute("ext:score") IsNot Nothing _
							AndAlso xmlReader.GetAttribute("ext:score") <> "100" Then
							Exit While
						End If

						Dim releaseId = xmlReader.GetAttribute("id")
						Dim releaseTypes = ""
						Dim releaseStatus = ""
						Dim releaseTitle = ""
						' Starts as the recording artist, and the release's own credit name
						' replaces it when one is present.
						Dim albumArtist = artist
						Dim releaseDate = ""
						Dim releaseYear = ""
						Dim releaseLabel = ""
						Dim releaseCatNo = ""
						Dim releaseCountry = ""

						Dim releaseArtists = New List(Of String)
						Dim releaseDiscCount = 0
						Dim releaseSplit = 0
						Dim tags = New List(Of String)

						' The subtree reader confines this loop to the current release; disposing
						' it leaves the outer reader at the release's end element.
						Using releaseReader = xmlReader.ReadSubtree()
							While releaseReader.Read()
								If releaseReader.NodeType = XmlNodeType.Element Then
									Select Case releaseReader.Name
										Case "title"
											releaseTitle = releaseReader.ReadString()

										Case "status"
											releaseStatus = releaseReader.ReadString()

										Case "artist-credit"
											Using creditReader = releaseReader.ReadSubtree()
												While creditReader.Read()
													If creditReader.NodeType = XmlNodeType.Element Then
														If creditReader.Name = "name" Then
															albumArtist = xmlReader.ReadString()
														ElseIf creditReader.Name = "tag" Then
															Dim s = xmlReader.ReadString()
															If s.Length > 0 Then
																' Four-digit numeric tags such as "1999" are skipped
																' so year-like tags never become genres; others are
																' proper-cased, so "hip hop" becomes "Hip Hop".
																If s.Length <> 4 OrElse Not Integer.TryParse(s, 0) Then tags.Add(StrConv(s, VbStrConv.ProperCase))
															End If
														End If
													End If
												End While
											End Using

										Case "date"
											releaseDate = releaseReader.ReadString()
											Dim releaseDateSplit = releaseDate.Split("-"c)
											' "1999-05-12" gives the year "1999"; a date without
											' hyphens is used whole as the year.
											If releaseDateSplit.Length > 0 Then releaseYear = releaseDateSplit(0)

										Case "country"
											releaseCountry = releaseReader.ReadString()

										Case "release-group"
											' The group type, for example "Album", later decides
											' which result list this release joins.
											releaseTypes = releaseReader.GetAttribute("type")
											Using releaseGroupReader = releaseReader.ReadSubtree()
												While releaseGroupReader.Read()
													If releaseGroupReader.NodeType = XmlNodeType.Element Then
														If releaseGroupReader.Name = "artist-credit" Then
															Using creditReader = releaseReader.ReadSubtree()
																While creditReader.Read()
																End While
															End Using
														ElseIf releaseGroupReader.Name = "name" Then
															Dim s = xmlReader.ReadString()
															If s.Length > 0 Then
																' The same four-digit filter applies here. Names
																' gathered in this list become the preferred genre
																' candidates.
																If s.Length <> 4 OrElse Not Integer.TryParse(s, 0) Then releaseArtists.Add(StrConv(s, VbStrConv.ProperCase))
															End If
														End If
													End If
												End While
											End Using

										Case "label-info"
											Using labelReader = releaseReader.ReadSubtree()
												While labelReader.Read()
													If labelReader.NodeType = XmlNodeType.Element Then
														If labelReader.Name = "name" Then
															releaseLabel = labelReader.ReadString()
														ElseIf labelReader.Name = "tag-list" Then
															Using tagsReader = labelReader.ReadSubtree()
																' Draining the tag list keeps any name elements
																' inside it from overwriting releaseLabel.
																While tagsReader.Read()
																End While
															End Using
														End If
													End If
												End While
											End Using

										Case "medium-list"
											' Total disc count; stays 0 when the attribute is
											' missing or not numeric.
											Int32.TryParse(releaseReader.GetAttribute("count"), releaseDiscCount)

										Case "medium"
											' Counts medium elements in document order. The
											' medium's position element may later replace this
											' value.
											releaseSplit += 1
											' With consolidateDiscs, the second and later media of
											' a release produce no response.
											If releaseSplit = 1 OrElse Not consolidateDiscs Then
												Dim releaseResponse = New RequestResponse With {
													.Host = WebHost.MusicBrainz,
													.Id = releaseId
												}

												If Not String.IsNullOrEmpty(releaseTypes) Then
													' Type and status are joined with a space, so
													' "Album" and "Official" give "Album Official".
													releaseResponse.Tags(TagCode.AlbumType) = releaseTypes & If(String.IsNullOrEmpty(releaseStatus), "", " " & releaseStatus)
												End If

												releaseResponse.Tags(TagCode.Album) = releaseTitle

												' Track-oriented results always carry the recording
												' artist and add AlbumArtist only when it differs,
												' ignoring case. Album-oriented results always carry
												' AlbumArtist and add Artist only when it differs.
												If trackOrientedResults Then
													releaseResponse.Tags(TagCode.Artist) = artist

													If String.Compare(albumArtist, artist, StringComparison.OrdinalIgnoreCase) <> 0 Then
														releaseResponse.Tags(TagCode.AlbumArtist) = albumArtist
													End If
												Else
													releaseResponse.Tags(TagCode.AlbumArtist) = albumArtist

													If String.Compare(albumArtist, artist, StringComparison.OrdinalIgnoreCase) <> 0 Then
														releaseResponse.Tags(TagCode.Artist) = artist
													End If
												End If

												releaseResponse.Tags(TagCode.Year) = releaseYear
												releaseResponse.Tags(TagCode.EpisodeDate) = releaseDate
												releaseResponse.Tags(TagCode.Publisher) = releaseLabel
												releaseResponse.Tags(TagCode.Composer) = releaseCatNo
												' The country value is stored upper-cased in
												' OtherTags.
												releaseResponse.Tags(TagCode.OtherTags) = releaseCountry.ToUpper()

												' Release-group names are the genre source unless
												' none were found or the ArtistGenresOnly setting is
												' on; then the artist-credit tags are used.
												If releaseArtists.Count = 0 OrElse Settings.TaggingSettings.AutoTag.ArtistGenresOnly Then
													releaseArtists = tags
												End If

												' The first candidate becomes Genre. GenreSplits is
												' written only when GetUniqueValues returns more
												' than one value, joined by null characters.
												If releaseArtists.Count > 0 Then
													releaseResponse.Tags(TagCode.Genre) = releaseArtists(0)
													If releaseArtists.Count > 1 Then
														Dim genres = StringHelper.GetUniqueValues(releaseArtists)
														If genres.Length > 1 Then releaseResponse.Tags(TagCode.GenreSplits) = StringHelper.GetCombinedValue(genres, ControlChars.NullChar)
													End If
												End If

												releaseResponse.Tags(TagCode.Title) = title
												releaseResponse.Tags(TagCode.FileDuration) = length

												' Collects five null-terminated fields per track
												' (artist, pipe-separated artist list, title, length
												' and an empty id) for Custom1.
												Dim releaseTracks = New StringBuilder(2048)
												Dim releaseTrackFound = False
												Using mediumReader = releaseReader.ReadSubtree()
													Dim trackArtist = ""
													Dim trackArtists = ""
													Dim trackTitle As String = Nothing
													While mediumReader.Read()
														If mediumReader.NodeType = XmlNodeType.Element Then
															If mediumReader.Name = "position" Then
																' Only the first position element counts. It
																' replaces the medium ordinal, and a non-numeric
																' position sets releaseSplit to 0.
																If Not releaseTrackFound Then
																	releaseTrackFound = True
																	Int32.TryParse(mediumReader.ReadString(), releaseSplit)
																End If
															ElseIf mediumReader.Name = "format" Then
																releaseResponse.Tags(TagCode.FileFormat) = mediumReader.ReadString()
															ElseIf mediumReader.Name = "track-list" Then
																' TrackCount is taken straight from the attribute
																' and is Nothing when the attribute is absent.
																releaseResponse.Tags(TagCode.TrackCount) = mediumReader.GetAttribute("count")
																Dim trackListOffset As Integer
																' The offset is zero-based, and TrackNo stores the
																' one-based first track: an offset of 10 gives "11".
																If Int32.TryParse(mediumReader.GetAttribute("offset"), trackListOffset) Then releaseResponse.Tags(TagCode.TrackNo) = (trackListOffset + 1).ToString()
															ElseIf mediumReader.Name = "track" Then
																' A new track element clears all per-track values,
																' so nothing carries over from the previous track.
																trackArtist = ""
																trackArtists = ""
																trackTitle = ""
																releaseTrackLength = ""
															ElseIf mediumReader.Name = "artist-credit" Then
																' Once the track has an artist, later credits inside
																' the same track are skipped by reading them to the
																' end.
																If trackArtist.Length > 0 Then
																	Using creditReader = mediumReader.ReadSubtree()
																		While creditReader.Read()
																		End While
																	End Using
																Else
																	' nameFound keeps only the first name of each
																	' name-credit. artistFound marks names seen after an
																	' artist element, and those also go into the pipe
																	' list.
																	Dim nameFound = False
																	Dim artistFound = False
																	Dim joinPhrase As String = Nothing
																	Dim pendingPhrase As String = Nothing
																	Using creditReader = mediumReader.ReadSubtree()
																		While creditReader.Read()
																			If creditReader.NodeType = XmlNodeType.Element Then
																				If creditReader.Name = "name-credit" Then
																					If pendingPhrase IsNot Nothing Then joinPhrase = pendingPhrase
																					pendingPhrase = creditReader.GetAttribute("joinphrase")
																					nameFound = False
																					artistFound = False
																				ElseIf creditReader.Name = "artist" Then
																					artistFound = True
																				ElseIf creditReader.Name = "name" Then
																					Dim name = creditReader.ReadString()
																					If Not nameFound Then
																						nameFound = True
																						If trackArtist.Length = 0 Then
																							trackArtist = name
																						Else
																							' joinPhrase is replaced only when the preceding
																							' name-credit carries the attribute, so an earlier phrase
																							' carries over to later names. For credits "A"
																							' (joinphrase " & ") and then "B", the result is "A
																							' & B".
																							trackArtist = trackArtist & joinPhrase & name
																						End If
																					End If
																					' With credited artists "A" and "B", trackArtists
																					' becomes "A|B", while trackArtist keeps the join
																					' phrases.
																					If artistFound Then
																						If trackArtists.Length = 0 Then
																							trackArtists = name
																						Else
																							trackArtists = trackArtists & "|" & name
																						End If
																					End If
																				ElseIf creditReader.Name = "tag-list" Then
																					' Draining the tag list stops tag names from being
																					' read as artist names.
																					Using tagsReader = creditReader.ReadSubtree()
																						While tagsReader.Read()
																						End While
																					End Using
																				End If
																			End If
																		End While
																	End Using
																End If
															ElseIf mediumReader.Name = "title" Then
																' The first non-empty title within a track is kept,
																' and later titles are ignored.
																If String.IsNullOrEmpty(trackTitle) Then trackTitle = xmlReader.ReadString()
															ElseIf mediumReader.Name = "duration" OrElse mediumReader.Name = "length" Then
																' Whichever of duration or length appears first
																' supplies the track length.
																If releaseTrackLength.Length = 0 Then releaseTrackLength = xmlReader.ReadString()
															ElseIf mediumReader.Name = "tag-list" Then
																Using labelReader = mediumReader.ReadSubtree()
																	While labelReader.Read()
																	End While
																End Using
															End If
														ElseIf mediumReader.NodeType = XmlNodeType.EndElement AndAlso mediumReader.Name = "track" Then
															' A track's closing element writes its record. Null
															' characters separate the fields, and a field may be
															' empty.
															releaseTracks.Append(trackArtist)
															releaseTracks.Append(ControlChars.NullChar)
															releaseTracks.Append(trackArtists)
															releaseTracks.Append(ControlChars.NullChar)
															releaseTracks.Append(trackTitle)
															releaseTracks.Append(ControlChars.NullChar)
															releaseTracks.Append(releaseTrackLength)
															releaseTracks.Append(ControlChars.NullChar)
															Dim mbId = ""
															releaseTracks.Append(mbId)
															releaseTracks.Append(ControlChars.NullChar)
														End If
													End While
												End Using

												' Media that don't match the requested disc are
												' dropped after parsing, so their tracks are still
												' read and skipped.
												If discNo <= 0 OrElse releaseSplit = discNo Then
													releaseResponse.Tags(TagCode.Custom1) = releaseTracks.ToString()

													' DiscNo is written only for multi-disc releases or
													' a later medium. For a count of 2 and position 2,
													' DiscNo and DiscCount are both "2".
													If releaseDiscCount > 1 OrElse releaseSplit > 1 Then
														releaseResponse.Tags(TagCode.DiscNo) = releaseSplit.ToString()
														If releaseDiscCount > 1 Then releaseResponse.Tags(TagCode.DiscCount) = releaseDiscCount.ToString()
													End If

													' Only an "Album" type, ignoring case, joins
													' releases. Every other type, including an empty
													' one, goes to singles.
													If String.Compare(releaseTypes, "Album", StringComparison.OrdinalIgnoreCase) = 0 Then
														releases.Add(releaseResponse)
													Else
														singles.Add(releaseResponse)
													End If
												End If
											End If
									End Select
								End If
							End While
							releaseReader.Close()
						End Using
					ElseIf xmlReader.NodeType = XmlNodeType.Element Then
						Select Case xmlReader.Name
							Case "recording"
								' The same score cut-off as for releases: once an album exists, a
								' recording scored below 100 ends the parse.
								If releases.Count > 0 _
									AndAlso xmlReader.GetAttribute("ext:score") IsNot Nothing _
									AndAlso xmlReader.GetAttribute("ext:score") <> "100" Then
									Exit While
								End If

							Case "title"
								title = xmlReader.ReadString() ' track title
							Case "length"
								length = xmlReader.ReadString() ' track length

							Case "artist-credit"
								' Each name inside this credit overwrites artist, so the last name
								' read is kept.
								Using creditReader = xmlReader.ReadSubtree()
									While creditReader.Read()
										If creditReader.NodeType = XmlNodeType.Element AndAlso creditReader.Name = "name" Then
											artist = xmlReader.ReadString() ' track artist
										End If
									End While
								End Using
						End Select
					End If
				End While
			End Using

			' Non-album releases follow all albums, so album matches come first in the result.
			releases.AddRange(singles)
			Return releases
		End Function

		''' <summary>
		''' Makes up to three attempts and retries only when the service answers 503; any other
		''' failure, or a third failure, is rethrown. The user agent uses the first three characters
		''' of the product version.
		''' </summary>
		Private Shared Function RequestXml(ByVal query As String, Optional ByVal timeout As Integer = 20000) As String
			Dim webApi = New Net.HttpSession(timeout) With {.UserAgent = "MusicBee/" + Application.ProductVersion.Substring(0, 3)}

			For i = 1 To 3
				Try
					Dim interval = (DateTime.UtcNow.Ticks - lastRequestTime) \ TimeSpan.TicksPerMillisecond ' 0.6 requests/sec
					' If the last request was 400 ms ago, this sleeps 1100 ms, so consecutive
					' requests are at least 1500 ms apart.
					If interval < 1500 Then Thread.Sleep(1500 - CInt(interval))
					lastRequestTime = DateTime.UtcNow.Ticks
					Return webApi.RequestXml("http://musicbrainz.org/ws/2/" + query)
				Catch ex As WebException
					If i = 3 OrElse TypeOf ex.Response IsNot HttpWebResponse OrElse DirectCast(ex.Response, HttpWebResponse).StatusCode <> HttpStatusCode.ServiceUnavailable Then Throw
					' Resetting the timestamp after a 503 makes the retry wait the full 1500 ms.
					lastRequestTime = DateTime.UtcNow.Ticks
				End Try
			Next

			Return Nothing
		End Function

	End Class

#End Region

	'#################################################################################################################################################
#Region "LoloLyrics Api"

	Private Class LoloLyricsApi

		''' <summary>
		''' A status element whose text isn't "OK" (ignoring case) yields Nothing. Otherwise the
		''' first response element's text becomes the lyrics.
		''' </summary>
		Public Shared Function GetLyrics(ByVal artistName As String, ByVal trackTitle As String) As LyricsInformation
			Dim webApi = New Net.HttpSession(10000)
			Dim xml = webApi.RequestXml("http://api.lololyrics.com/0.5/getLyric?artist=" + Uri.EscapeDataString(artistName) + "&track=" + Uri.EscapeDataString(trackTitle))
			Using xmlReader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
				xmlReader.WhitespaceHandling = WhitespaceHandling.None
				While xmlReader.Read()
					If xmlReader.NodeType = XmlNodeType.Element Then
						If [String].Compare(xmlReader.Name, "status", StringComparison.Ordinal) = 0 AndAlso [String].Compare(xmlReader.ReadString(), "OK", StringComparison.OrdinalIgnoreCase) <> 0 Then
							Return Nothing
						ElseIf [String].Compare(xmlReader.Name, "response", StringComparison.Ordinal) = 0 Then
							Return New LyricsInformation(WebHost.LoloLyrics, xmlReader.ReadString())
						End If
					End If
				End While
			End Using
			Return Nothing
		End Function

	End Class

#End Region

	'#################################################################################################################################################
#Region "LyricWiki Api"

	Private Class LyricWikiApi

		''' <summary>
		''' Searches the page revision for a lyrics tag pair and returns the trimmed text between
		''' the tags. Text carrying the takedown marker yields Nothing.
		''' </summary>
		Public Shared Function GetLyrics(ByVal artistName As String, ByVal trackTitle As String) As LyricsInformation
			Dim webApi = New Net.HttpSession(5000)
			Dim xml = webApi.RequestXml("http://lyrics.wikia.com/api.php?action=query&prop=revisions&rvprop=content&format=xml&titles=" + Uri.EscapeDataString(artistName) + ":" + Uri.EscapeDataString(trackTitle))
			Using xmlReader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
				xmlReader.WhitespaceHandling = WhitespaceHandling.None
				While xmlReader.Read()
					If xmlReader.NodeType = XmlNodeType.Element AndAlso xmlReader.Name = "rev" Then
						Dim output = xmlReader.ReadString()
						Dim idx = output.IndexOf("<lyrics>", StringComparison.OrdinalIgnoreCase)
						If idx <> -1 Then
							' Skips past the eight characters of the opening "<lyrics>" tag.
							idx += 8
							Dim lyricsEnd = output.IndexOf("</lyrics>", idx, StringComparison.OrdinalIgnoreCase)
							output = output.Substring(idx, lyricsEnd - idx).Trim()
							If output.IndexOf("{{gracenote_takedown}}", StringComparison.OrdinalIgnoreCase) <> -1 Then Return Nothing
							Return New LyricsInformation(WebHost.LyricWiki, output)
						End If
					End If
				End While
			End Using
			Return Nothing
		End Function

	End Class

#End Region

	'#################################################################################################################################################
#Region "ChartLyrics Api"

	Private Class ChartLyricsApi

		''' <summary>
		''' A result whose artist isn't similar to the requested one yields Nothing. The correction
		''' URL is attached only when it appears before the Lyric element.
		''' </summary>
		Public Shared Function GetLyrics(ByVal artistName As String, ByVal trackTitle As String) As LyricsInformation
			Dim webApi = New Net.HttpSession(5000)
			Dim xml = webApi.RequestXml("http://api.chartlyrics.com/apiv1.asmx/SearchLyricDirect?artist=" + Uri.EscapeDataString(artistName) + "&song=" + Uri.EscapeDataString(trackTitle))
			Using xmlReader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
				xmlReader.WhitespaceHandling = WhitespaceHandling.None
				Dim lyricsUrl = Url.Empty
				While xmlReader.Read()
					If xmlReader.NodeType = XmlNodeType.Element Then
						If [String].Compare(xmlReader.Name, "LyricArtist", StringComparison.OrdinalIgnoreCase) = 0 Then
							If Not StringHelper.IsSimilar(xmlReader.ReadString(), artistName) Then Return Nothing
						ElseIf [String].Compare(xmlReader.Name, "LyricCorrectUrl", StringComparison.OrdinalIgnoreCase) = 0 Then
							lyricsUrl = New Url(xmlReader.ReadString())
						ElseIf [String].Compare(xmlReader.Name, "Lyric", StringComparison.OrdinalIgnoreCase) = 0 Then
							Return New LyricsInformation(WebHost.ChartLyrics, xmlReader.ReadString(), lyricsUrl)
						End If
					End If
				End While
			End Using
			Return Nothing
		End Function

	End Class

#End Region

	'#################################################################################################################################################
#Region "AcoustId Web Api"

	Private Class AcoustIdApi
		''' <summary>
		''' Timestamp of this class's last lookup, kept apart from the MusicBrainz timer.
		''' </summary>
		Private Shared lastRequestTime As Long

		''' <summary>
		''' Status stays empty unless an artist is found, and then it becomes "OK". Files not on
		''' mass storage are returned unchanged without running the tool.
		''' </summary>
		Public Shared Function IdentifyTrack(ByVal file As MediaFile) As RequestResponse
			Dim response = New RequestResponse With {.Status = "", .Source = file}
			If Not file.Storage.IsMassStorageDevice Then Return response

			Dim duration As String = Nothing

			' The fingerprint tool runs from the startup directory with the quoted file path as
			' its only argument. Its standard output is captured.
			Using fpCalc = New Process()
				fpCalc.StartInfo.FileName = "fpcalc.exe"
				fpCalc.StartInfo.CreateNoWindow = True
				fpCalc.StartInfo.UseShellExecute = False
				fpCalc.StartInfo.RedirectStandardOutput = True
				fpCalc.StartInfo.WorkingDirectory = Settings.EnvironmentSettings.StartupPath
				fpCalc.StartInfo.Arguments = """" & file.Url & """"

				Try
					fpCalc.Start()
					Using reader = fpCalc.StandardOutput
						Dim encoding = fpCalc.StandardOutput.CurrentEncoding
						' The output text is turned back into bytes with the reader's encoding and
						' then decoded as UTF-8.
						Dim buf = encoding.GetBytes(reader.ReadToEnd())
						Using s = New StringReader(System.Text.Encoding.UTF8.GetString(buf))
							' The first output line is skipped; the second gives the duration and
							' the third the fingerprint, each after a fixed-length prefix. Any
							' failure, such as a missing tool or short output, is swallowed and
							' leaves Id empty, so no lookup follows.
							s.ReadLine()
							duration = s.ReadLine().Substring(9)
							response.Id = s.ReadLine().Substring(12)
						End Using
					End Using
					fpCalc.WaitForExit()
				Catch
				End Try
			End Using

			If Not [String].IsNullOrEmpty(response.Id) Then
				' 3 requests/sec for analyzing and fingerprint lookups
				Dim interval = (DateTime.UtcNow.Ticks - lastRequestTime) \ TimeSpan.TicksPerMillisecond
				' When the last lookup was 100 ms ago, this sleeps 250 ms; after more than 333 ms
				' it doesn't wait at all.
				If interval <= 333 Then Thread.Sleep(350 - CInt(interval))
				lastRequestTime = DateTime.UtcNow.Ticks
				Dim webApi = New Net.HttpSession(20000)
				Try
					Dim xml = webApi.RequestXml("http://api.acoustid.org/v2/lookup?format=xml&client=YOUR_ACOUSTID_CLIENT_KEY&meta=recordings&duration=" + duration + "&fingerprint=" + response.Id)
					Using xmlReader As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
						xmlReader.WhitespaceHandling = WhitespaceHandling.None
						While xmlReader.Read()
							If xmlReader.NodeType = XmlNodeType.Element Then
								' Each title element overwrites Title, so the title kept is the
								' last one before the first name element.
								If xmlReader.Name = "title" Then
									response.Tags(TagCode.Title) = xmlReader.ReadString()
								ElseIf xmlReader.Name = "name" AndAlso [String].IsNullOrEmpty(response.Tags(TagCode.Artist)) Then
									response.Status = "OK"
									response.Tags(TagCode.Artist) = xmlReader.ReadString()
									Return response
								End If
							End If
						End While
					End Using
				Catch
				End Try
			End If

			Return response
		End Function

	End Class

#End Region

	Partial Public Class iTunesStore

		''' <summary>
		''' Shared caches: artist names are matched ignoring case, and the album, track and id-keyed
		''' tables use exact ordinal keys.
		''' </summary>
		Private Shared ReadOnly artistLookup As New Dictionary(Of String, KeyValuePair(Of Byte, String)())(StringComparer.OrdinalIgnoreCase)
		Private Shared ReadOnly artistAlbumLookup As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())(StringComparer.Ordinal)
		Private Shared ReadOnly artistTrackLookup As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())(StringComparer.Ordinal)
		Private Shared ReadOnly albumTrackLookup As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())(StringComparer.Ordinal)
		Private Shared ReadOnly artistSearchResultsLookup As New Dictionary(Of String, KeyValuePair(Of Byte, String)()())(StringComparer.OrdinalIgnoreCase)
		''' <summary>
		''' Two-letter region code of the current system region, read once.
		''' </summary>
		Private Shared ReadOnly countryCode As String = RegionInfo.CurrentRegion.TwoLetterISORegionName

		''' <summary>
		''' Returns the Value of the first entry GetArtist returns, or Nothing when GetArtist
		''' returns Nothing.
		''' </summary>
		Public Shared Function GetArtistId(ByVal artistName As String) As String
			Dim result = GetArtist(artistName)
			Return If(result Is Nothing, Nothing, result(0).Value)
		End Function

	End Class

End Class
End Namespace
