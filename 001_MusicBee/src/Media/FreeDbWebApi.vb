' Talks to a freedb CDDB server over HTTP. A disc-id query becomes a list of match cookies, and a
' chosen cookie is read back into album and track details. Both public functions go through
' ExecuteQuery, which sends the command with the fixed hello/proto suffix, picks a text encoding
' for the reply with GetEncoding, and splits the reply into a status code and text lines.
' QueryMatchingDiscs turns each match line into a RequestResponse carrying category, id, artist
' and album. RetrieveDiscInformation needs that Category tag and Id to build its read command.
Imports System.IO
Imports System.Text
Imports MusicBee.Net
Imports MusicBee.Settings

Namespace Media
Partial Friend Class WebServices
    Partial Private Class FreeDbWebApi

        ' -------------------------------------------------------------------------------------------------------------
        ' QueryMatchingDiscs
        ' -------------------------------------------------------------------------------------------------------------

        Public Shared Function QueryMatchingDiscs(discId As String) As List(Of RequestResponse)
            Dim results As New List(Of RequestResponse)()
            ' The first reply line holds the status code and text. For an exact match that text is
            ' itself the match, so Results(0) is parsed directly.
            Dim queryResponse As QueryResponse = ExecuteQuery("cmd=cddb+query+" & discId)

            ' Any code other than 200, 210 or 211 yields an empty list. That includes the blank
            ' code ExecuteQuery leaves when the status line cannot be parsed.
            Select Case queryResponse.ResponseCode
                Case "200"
                    ' Found Exact Match
                    results.Add(ParseMatchingDiscsQueryResults(queryResponse.Results(0)))
                Case "210", "211"
                    ' 210 Found 1 or more Exact Matches
                    ' 211 Found Multiple, Inexact Matches
                    queryResponse.Results.RemoveAt(0)
                    ' For 210 and 211 the status line's text is only a heading, so it is dropped
                    ' and each remaining line is one match.
                    For Each result As String In queryResponse.Results
                        results.Add(ParseMatchingDiscsQueryResults(result))
                    Next
            End Select

            Return results
        End Function

        ' -------------------------------------------------------------------------------------------------------------
        ' RetrieveDiscInformation
        ' -------------------------------------------------------------------------------------------------------------

        Public Shared Function RetrieveDiscInformation(cookie As RequestResponse) As AlbumInformation
            ' Builds 'cddb read <category> <discid>' from the cookie, so the cookie needs the
            ' Category tag and Id that ParseMatchingDiscsQueryResults fills in.
            Dim queryResponse As QueryResponse = ExecuteQuery("cmd=cddb+read+" & cookie.Tags(TagCode.Category) & "+" & cookie.Id)
            ' Only 210 signals a disc record. Any other code returns an empty AlbumInformation,
            ' never Nothing, and the status text is then removed so only KEY=value lines remain.
            If queryResponse.ResponseCode <> "210" Then Return New AlbumInformation()
            queryResponse.Results.RemoveAt(0)

            Dim album As New AlbumInformation()
            Dim titles As New List(Of String)()

            For Each result As String In queryResponse.Results
                ' Lines starting with # are comments, and lines without '=' carry no key, so both
                ' are skipped.
                If result.StartsWith("#") Then Continue For
                Dim index As Integer = result.IndexOf("="c)
                If index = -1 Then Continue For

                Dim key As String = result.Substring(0, index)
                Select Case key
                    ' These keys are matched only to be ignored, so they never reach the TTITLE
                    ' and EXTT checks in Case Else.
                    Case "DISCID"
                    ' Name is appended to rather than assigned because a long title can span
                    ' several DTITLE lines. Example: 'DTITLE=Various / Hits' gives Artist 'Various
                    ' Artists' and Name 'Hits'.
                    Case "DTITLE"
                        Dim title As String = result.Substring(index + 1)
                        index = title.IndexOf(" / ")
                        If index <> -1 Then
                            album.Artist = title.Substring(0, index).Trim()
                            If album.Artist = "Various" Then album.Artist = "Various Artists"
                            album.Name &= title.Substring(index + 3).Trim()
                        Else
                            album.Name &= title.Trim()
                        End If
                    Case "DYEAR"
                        album.Year = result.Substring(index + 1).Trim()
                    Case "DGENRE"
                        album.Genre = result.Substring(index + 1).Trim()
                    Case "EXTD"
                    Case "PLAYORDER"
                    Case Else
                        If key.StartsWith("TTITLE") Then
                            Dim trackNo As Integer
                            ' The key suffix is a zero-based track index. Non-numeric suffixes and
                            ' indexes outside 0..99 are dropped.
                            If Integer.TryParse(key.Substring(6), trackNo) AndAlso trackNo >= 0 AndAlso trackNo <= 99 Then
                                ' A repeated TTITLEn key continues that track's title, so its text
                                ' is appended.
                                If trackNo < titles.Count Then
                                    titles(trackNo) &= result.Substring(index + 1)
                                Else
                                    ' Missing lower indexes are padded with empty strings so that
                                    ' list position equals track index. Example: TTITLE0=a then
                                    ' TTITLE2=c gives ['a', '', 'c'], and the empty entry later
                                    ' becomes 'Track 02'.
                                    For i As Integer = titles.Count To trackNo - 1
                                        titles.Add("")
                                    Next

                                    titles.Add(result.Substring(index + 1))
                                End If
                            End If
                        ElseIf key.StartsWith("EXTT") Then
                        End If
                End Select
            Next

            ' Each collected title becomes a track numbered index+1, placed on disc 1 of 1. The
            ' number is also written into the TrackNo tag.
            For i As Integer = 0 To titles.Count - 1
                Dim trackTitle As String = titles(i)
                Dim track As New AlbumTrack()
                track.TrackNo = i + 1
                track(TagCode.TrackNo) = track.TrackNo.ToString()
                track.DiscNo = 1
                track.TotalDiscs = 1
                ' A ' / ' inside a track title separates a per-track artist from the title.
                ' Without it DisplayArtist stays Nothing, and an empty title falls back to 'Track
                ' NN'.
                Dim index As Integer = trackTitle.IndexOf(" / ")
                If index = -1 Then
                    track.DisplayArtist = Nothing
                    If trackTitle.Length > 0 Then
                        track.Title = trackTitle
                    Else
                        track.Title = ("Track " & track.TrackNo.ToString("00"))
                    End If
                Else
                    track.DisplayArtist = trackTitle.Substring(0, index).TrimEnd()
                    track.Title = trackTitle.Substring(index + 3).Trim()
                End If
                album.Tracks.Add(track)
            Next

            Return album
        End Function

        ' -------------------------------------------------------------------------------------------------------------
        ' Implementation
        ' -------------------------------------------------------------------------------------------------------------

        Private Shared Function GetEncoding(buffer As Byte()) As Encoding
            ' Chooses UTF-8, ASCII or Latin-1 for the raw reply. A UTF-8 BOM means UTF-8.
            ' Otherwise every byte must fit a UTF-8 lead/continuation pattern, and any violation
            ' returns Latin-1. ASCII is kept only when no multi-byte sequence appears.
            Dim byteCount As Integer = buffer.Length

            ' Fast check for utf-8 BOM
            If byteCount >= 3 AndAlso buffer(0) = &HEF AndAlso buffer(1) = &HBB AndAlso buffer(2) = &HBF Then
                Return Encoding.UTF8
            End If

            Dim detectedEncoding As Encoding = Encoding.ASCII
            Dim sequenceLength As Integer

            For i As Integer = 0 To byteCount - 1
                Dim b As Byte = buffer(i)

                ' Only certain byte values are allowable as a leading byte for a sequence
                If (b And &HFE) = &HFC Then
                    sequenceLength = 5
                ElseIf (b And &HFC) = &HF8 Then
                    sequenceLength = 4
                ElseIf (b And &HF8) = &HF0 Then
                    sequenceLength = 3
                ElseIf (b And &HF0) = &HE0 Then
                    sequenceLength = 2
                ElseIf (b And &HE0) = &HC0 Then
                    sequenceLength = 1
                ElseIf (b And &H80) = &H0 Then
                    sequenceLength = 0
                Else
                    ' Other byte values are disallowed, therefore a non BOM'd utf-8
                    ' byte stream
                    Return latin1Encoding
                End If

                ' Advancing i here makes the outer loop resume after the sequence. Example: C3 A9
                ' sets sequenceLength 1, and A9 AND C0 = 80 passes, so the result is UTF-8. E9
                ' followed by 20 fails on 20 and returns Latin-1. A sequence cut off by the end of
                ' the buffer still counts as UTF-8.
                If sequenceLength > 0 Then
                    detectedEncoding = Encoding.UTF8

                    While sequenceLength > 0
                        i += 1
                        If i >= byteCount Then Exit While
                        If (buffer(i) And &HC0) <> &H80 Then Return latin1Encoding
                        sequenceLength -= 1
                    End While
                End If
            Next

            Return detectedEncoding
        End Function

        Private Shared Function ExecuteQuery(command As String) As QueryResponse
            Dim session As New HttpSession()
            session.Timeout = CType(30000, Duration)
            Dim result As New QueryResponse()
            result.ResponseCode = ""
            Dim basePath As Url = ("http://" & EnvironmentConfiguration.Internet.FreeDbServer & "/~cddb/cddb.cgi")
            ' A configured server setting that yields a URL with no host falls back to
            ' freedb.freedb.org.
            If basePath.Host Is Nothing Then basePath = "http://freedb.freedb.org/~cddb/cddb.cgi"

            ' The command and the hello/proto suffix are passed together as the request data.
            Using stream As Stream = session.RequestStream(basePath, (command & helloString))
                ' The whole reply is read into one buffer sized from the stream length, then
                ' decoded with the encoding GetEncoding picks.
                Dim length As Integer = CInt(stream.Length)
                Dim buffer As Byte() = New Byte(length - 1) {}
                stream.Read(buffer, 0, length)
                stream.Close()
                Dim response As String = GetEncoding(buffer).GetString(buffer)
                Dim separator() As String = {Environment.NewLine}
                ' Splitting with StringSplitOptions.None keeps empty lines, which the loop below
                ' treats as the end of data.
                Dim lines As String() = response.Split(separator, StringSplitOptions.None)
                If lines.Length = 0 Then Return result
                result.Results = New List(Of String)()

                ' The first line is 'code text'. Without a space no code is set, so ResponseCode
                ' stays blank and Results stays empty, which both callers treat as no result.
                Dim spaceIndex As Integer = lines(0).IndexOf(" "c)
                If spaceIndex = -1 Then Return result
                result.ResponseCode = lines(0).Substring(0, spaceIndex)
                result.Results.Add(lines(0).Substring(spaceIndex + 1))

                ' Data lines are collected until an empty line or a line starting with '.', which
                ' marks the end of the list.
                For i As Integer = 1 To lines.Length - 1
                    Dim line As String = lines(i)
                    If line.Length = 0 Then Exit For
                    If line.StartsWith(".") Then Exit For
                    result.Results.Add(line)
                Next
            End Using

            Return result
        End Function

        Private Shared Function ParseMatchingDiscsQueryResults(result As String) As RequestResponse
            ' Splits a match line 'category discid artist / album' by position. Example: 'rock
            ' 1a2b3c4d Foo / Bar' gives category 'rock', Id '1a2b3c4d', artist 'Foo' and album
            ' 'Bar'.
            Dim cookie As New RequestResponse() With { .Host = WebHost.FreeDb }
            Dim offset As Integer = 0
            Dim separatorIndex As Integer = result.IndexOf(" "c)

            ' CATEGORY
            cookie.Tags(TagCode.Category) = result.Substring(0, separatorIndex)
            offset = separatorIndex + 1

            ' DISCID
            separatorIndex = result.IndexOf(" "c, offset)
            cookie.Id = result.Substring(offset, separatorIndex - offset)
            offset = separatorIndex + 1

            ' ARTIST NAME
            separatorIndex = result.IndexOf("/"c, offset)
            ' Subtracting one from the length drops the space before '/'. The offset of +2 skips
            ' '/ ', so the album starts at its first character.
            cookie.Tags(TagCode.Artist) = result.Substring(offset, separatorIndex - offset - 1)
            offset = separatorIndex + 2

            ' ALBUM NAME
            cookie.Tags(TagCode.Album) = result.Substring(offset)
            Return cookie
        End Function

        ' -------------------------------------------------------------------------------------------------------------
        ' Structures & Constants
        ' -------------------------------------------------------------------------------------------------------------

        Private Const helloString As String = "&hello=unknown+unknown+unknown+1.0.0&proto=6"
        ''' <summary>
        ''' Used whenever the reply bytes break the UTF-8 patterns checked in GetEncoding.
        ''' </summary>
        Private Shared ReadOnly latin1Encoding As Encoding = Encoding.GetEncoding("ISO-8859-1")

    End Class
End Class
End Namespace
