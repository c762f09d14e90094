' The proxy side of the stand-in: reads one request from a connection (a proxy request with the
' whole url, a CONNECT tunnel taken as a TLS server for the host, or a plain request with a Host
' header), has Services answer it and writes the answer back, then closes the connection.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Text

''' <summary>One request as the stand-in's services see it: the host and path asked for, the query and form values.</summary>
Friend Class Request
    Public Method As String
    Public Scheme As String = "http"
    Public Host As String
    Public Path As String = "/"
    Public QueryString As String = ""
    Public ReadOnly Values As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>A value of the query or the posted form; Nothing when it wasn't sent.</summary>
    Public Function Value(name As String) As String
        Dim found As String = Nothing
        Values.TryGetValue(name, found)
        Return found
    End Function

    Public ReadOnly Property Url As String
        Get
            Return Scheme & "://" & Host & Path & If(QueryString.Length > 0, "?" & QueryString, "")
        End Get
    End Property

    ''' <summary>name=value pairs joined by '&amp;', '+' for a space, as query strings and forms send them.</summary>
    Public Sub AddValues(encoded As String)
        For Each pair As String In encoded.Split("&"c)
            If pair.Length = 0 Then Continue For
            Dim equals As Integer = pair.IndexOf("="c)
            Dim name As String = If(equals = -1, pair, pair.Substring(0, equals))
            Values(Decode(name)) = If(equals = -1, "", Decode(pair.Substring(equals + 1)))
        Next
    End Sub

    Private Shared Function Decode(text As String) As String
        Return Uri.UnescapeDataString(text.Replace("+"c, " "c))
    End Function
End Class

''' <summary>An answer: status, content type and body; Note says in the log what was done.</summary>
Friend Class Reply
    Public Status As Integer = 200
    Public ContentType As String = "text/plain"
    Public Body As Byte() = {}
    Public LastModified As Date?
    Public Note As String
    ''' <summary>A live stream (a radio station's): sent with no Content-Length, its end the connection's.</summary>
    Public Live As Boolean

    Public Shared Function Text(content As String, contentType As String, Optional status As Integer = 200) As Reply
        Return New Reply With {.Status = status, .ContentType = contentType & "; charset=utf-8", .Body = Encoding.UTF8.GetBytes(content)}
    End Function

    Public Shared Function Xml(content As XElement, Optional status As Integer = 200) As Reply
        Return Text("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & content.ToString(), "text/xml", status)
    End Function

    Public Shared Function NotFound(Optional note As String = "not found") As Reply
        Return New Reply With {.Status = 404, .Body = Encoding.UTF8.GetBytes("Not found"), .Note = note}
    End Function
End Class

Friend NotInheritable Class Proxy

    Public Shared Sub Serve(client As TcpClient)
        Using client
            Dim stream As Stream = client.GetStream()
            Dim url As String = "?"
            Try
                Dim request As Request = ReadRequest(stream, "http")
                If request Is Nothing Then Return
                url = request.Url
                If request.Method = "CONNECT" Then
                    Dim host As String = request.Host
                    url = "CONNECT " & host
                    WriteAscii(stream, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    Dim tunnel As New SslStream(stream, False)
                    tunnel.AuthenticateAsServer(Certificates.ForHost(host), False, SslProtocols.Tls12 Or SslProtocols.Tls11 Or SslProtocols.Tls, False)
                    stream = tunnel
                    request = ReadRequest(stream, "https")
                    If request Is Nothing Then
                        Program.Log("CONNECT " & host & " -> tunnel closed without a request (is the stand-in's ca.crt trusted?)")
                        Return
                    End If
                    request.Host = host
                    url = request.Url
                End If
                Answer(request, stream)
            Catch ex As Exception
                Program.Log("? " & url & " -> connection failed: " & If(ex.InnerException, ex).Message)
            Finally
                stream.Dispose()
            End Try
        End Using
    End Sub

    Private Shared Sub Answer(request As Request, stream As Stream)
        Dim answered As Reply
        Try
            answered = Services.Answer(request)
        Catch ex As Exception
            answered = Reply.Text(ex.Message, "text/plain", 500)
            answered.Note = "error: " & ex.Message
        End Try
        Dim head As New StringBuilder()
        head.Append("HTTP/1.1 ").Append(answered.Status).Append(" "c).Append(ReasonPhrase(answered.Status)).Append(vbCrLf)
        head.Append("Content-Type: ").Append(answered.ContentType).Append(vbCrLf)
        If Not answered.Live Then head.Append("Content-Length: ").Append(answered.Body.Length).Append(vbCrLf)
        If answered.LastModified.HasValue Then head.Append("Last-Modified: ").Append(answered.LastModified.Value.ToUniversalTime().ToString("R")).Append(vbCrLf)
        ' A client talking to a proxy reads Proxy-Connection (Mono's does): without it, it would
        ' send its next request on this connection, which is closing.
        head.Append("Connection: close").Append(vbCrLf).Append("Proxy-Connection: close").Append(vbCrLf).Append(vbCrLf)
        WriteAscii(stream, head.ToString())
        If request.Method <> "HEAD" Then stream.Write(answered.Body, 0, answered.Body.Length)
        stream.Flush()
        Program.Log(request.Method & " " & request.Url & " -> " & answered.Status & " " & answered.Body.Length & If(answered.Note Is Nothing, "", " " & answered.Note))
    End Sub

    ''' <summary>The request line, headers and body; Nothing when the connection closes first.</summary>
    Private Shared Function ReadRequest(stream As Stream, scheme As String) As Request
        Dim line As String = ReadLine(stream)
        If String.IsNullOrEmpty(line) Then Return Nothing
        Dim parts As String() = line.Split(" "c)
        Dim request As New Request With {.Method = parts(0).ToUpperInvariant(), .Scheme = scheme}
        Do
            Dim header As String = ReadLine(stream)
            If String.IsNullOrEmpty(header) Then Exit Do
            Dim colon As Integer = header.IndexOf(":"c)
            If colon > 0 Then request.Headers(header.Substring(0, colon).Trim()) = header.Substring(colon + 1).Trim()
        Loop
        Dim target As String = parts(1)
        If request.Method = "CONNECT" Then
            ' The port after the colon is dropped, so a CONNECT to any port is answered as a TLS
            ' server for the host, where a real proxy would open a connection to that port.
            request.Host = target.Split(":"c)(0)
            Return request
        End If
        Dim schemeEnd As Integer = target.IndexOf("://", StringComparison.Ordinal)
        If schemeEnd <> -1 Then
            request.Scheme = target.Substring(0, schemeEnd).ToLowerInvariant()
            target = target.Substring(schemeEnd + 3)
            Dim pathStart As Integer = target.IndexOf("/"c)
            request.Host = If(pathStart = -1, target, target.Substring(0, pathStart))
            target = If(pathStart = -1, "/", target.Substring(pathStart))
        Else
            Dim host As String = Nothing
            request.Headers.TryGetValue("Host", host)
            request.Host = If(host, "")
        End If
        request.Host = request.Host.Split(":"c)(0).ToLowerInvariant()
        Dim queryStart As Integer = target.IndexOf("?"c)
        request.Path = If(queryStart = -1, target, target.Substring(0, queryStart))
        If queryStart <> -1 Then request.QueryString = target.Substring(queryStart + 1)
        request.AddValues(request.QueryString)
        Dim lengthText As String = Nothing
        ' Only a body announced by Content-Length is read. A body sent with Transfer-Encoding:
        ' chunked is left unread and adds no form values, where an HTTP/1.1 server would decode
        ' it.
        If request.Headers.TryGetValue("Content-Length", lengthText) AndAlso CInt(lengthText) > 0 Then
            Dim expect As String = Nothing
            If request.Headers.TryGetValue("Expect", expect) AndAlso expect.StartsWith("100", StringComparison.Ordinal) Then WriteAscii(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            Dim body(CInt(lengthText) - 1) As Byte
            Dim read As Integer = 0
            While read < body.Length
                Dim count As Integer = stream.Read(body, read, body.Length - read)
                If count <= 0 Then Exit While
                read += count
            End While
            request.AddValues(Encoding.UTF8.GetString(body, 0, read))
        End If
        Return request
    End Function

    Private Shared Function ReadLine(stream As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b As Integer = stream.ReadByte()
            If b = -1 Then
                If bytes.Count = 0 Then Return Nothing
                Exit Do
            End If
            If b = 10 Then Exit Do
            If b <> 13 Then bytes.Add(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Shared Sub WriteAscii(stream As Stream, text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
        stream.Flush()
    End Sub

    Private Shared Function ReasonPhrase(status As Integer) As String
        Select Case status
            Case 200 : Return "OK"
            Case 400 : Return "Bad Request"
            Case 403 : Return "Forbidden"
            Case 404 : Return "Not Found"
            ' Every status not listed here gets this phrase, for example the 401 that Services
            ' sends for a wrong fanart.tv key. HTTP names 401 Unauthorized.
            Case Else : Return "Internal Server Error"
        End Select
    End Function

End Class
