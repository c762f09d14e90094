' Performs one HTTP request per call with HttpWebRequest and turns the response into text, a
' ByteBuffer or header values only. Every public getter funnels into SendRequest, which builds the
' request from the public fields and follows redirects itself when credentials are set.
' SendRequest also records ContentType, _contentLength and RetryAfter on the instance before
' handing the body to ReadResponse. ReadResponse chooses a text encoding, reads the body
' (decompressing gzip), reports progress through ProgressHandler and decodes the bytes according
' to the request kind. Results are left in instance fields, so concurrent calls on one instance
' overwrite each other's values.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Xml

Friend NotInheritable Class HttpRequester

    ''' <summary>
    ''' Milliseconds, passed through CInt to HttpWebRequest.Timeout; the parameterless constructor
    ''' sets 20 seconds.
    ''' </summary>
    Public Timeout As Duration

    Public UserAgent As String = "MusicBee/3.7"

    ''' <summary>
    ''' When set, replaces the default Accept-Encoding: gzip header entirely, so gzip is requested
    ''' only if an entry here asks for it.
    ''' </summary>
    Public ExtraHeaders As List(Of KeyValuePair(Of String, String))

    ''' <summary>
    ''' A non-empty Username switches to NetworkCredential authentication and manual redirect
    ''' handling.
    ''' </summary>
    Public Username As String

    Public Password As String

    Public ContentType As String

    Public _contentLength As Long

    ''' <summary>
    ''' Raw Retry-After header of the last response that reached the normal path, or Nothing when
    ''' the header is absent.
    ''' </summary>
    Public RetryAfter As String

    ''' <summary>
    ''' Called with progress from 0 to 1 and _progressState; exceptions it throws while the body is
    ''' read are swallowed.
    ''' </summary>
    Public ProgressHandler As ValueChangedHandler = Nothing

    Public _progressState As Object = Nothing

    Public Flag As Boolean = False

    ''' <summary>
    ''' When True, an error response that has a body is read and returned like a normal one instead
    ''' of the WebException being rethrown.
    ''' </summary>
    Public _throwOnError As Boolean = False

    Private Shared ReadOnly _defaultEncoding As Encoding

    ''' <summary>
    ''' Depth of manual redirects in the current call chain; raised before each recursive
    ''' SendRequest and restored in Finally.
    ''' </summary>
    Private _redirectHops As Integer

    Shared Sub New()
        ' Fallback text encoding when neither the response headers nor the request kind choose
        ' one.
        _defaultEncoding = Encoding.GetEncoding("ISO-8859-1")
        ' ServicePointManager is process-wide, so once this class is first used the callback
        ' governs certificate checks for every web request in the process.
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)
    End Sub

    Public Sub New()
        Me.Timeout = CType(20000, Duration)
    End Sub

    Public Sub New(ByVal timeoutMilliseconds As Integer)
        Me.Timeout = CType(timeoutMilliseconds, Duration)
    End Sub

    ''' <summary>
    ''' The Xml kind decodes as UTF-8 by default and honours a non-UTF-8 encoding named in the XML
    ''' declaration.
    ''' </summary>
    Public Function GetString2(ByVal url As FilePath2) As String
        Return DirectCast(Me.SendRequest(RequestKind.Xml, url, Nothing), String)
    End Function

    Public Function GetString(ByVal url As FilePath2) As String
        Return DirectCast(Me.SendRequest(RequestKind.Text, url, Nothing), String)
    End Function

    Public Function PostString(ByVal url As FilePath2, ByVal requestContent As String) As String
        Return DirectCast(Me.SendRequest(RequestKind.Text, url, requestContent), String)
    End Function

    Public Function GetResponse(ByVal url As FilePath2) As ByteBuffer
        Return DirectCast(Me.SendRequest(RequestKind.BinaryData, url, Nothing), ByteBuffer)
    End Function

    Public Function GetStream(ByVal url As FilePath2) As Stream
        Dim binaryData As ByteBuffer = DirectCast(Me.SendRequest(RequestKind.BinaryData, url, Nothing), ByteBuffer)
        If binaryData.Data Is Nothing Then Return Nothing
        ' Wraps only the first Length bytes, because the array can be longer than the content
        ' read.
        Return New MemoryStream(binaryData.Data, 0, binaryData.Length)
    End Function

    Public Function PostStream(ByVal url As FilePath2, ByVal requestContent As String) As Stream
        Dim binaryData As ByteBuffer = DirectCast(Me.SendRequest(RequestKind.BinaryData, url, requestContent), ByteBuffer)
        If binaryData.IsEmpty() Then Return Nothing
        Return New MemoryStream(binaryData.Data, 0, binaryData.Length)
    End Function

    Public Function GetContentType(ByVal url As FilePath2) As String
        Return GetContentType(url, Me.Timeout)
    End Function

    Public Shared Function GetContentType(ByVal url As FilePath2, ByVal timeoutValue As Duration) As String
        Try
            Dim requester As HttpRequester = New HttpRequester(CInt(timeoutValue))
            requester.SendRequest(RequestKind.HeadersOnly, url, Nothing)
            ' Keeps only the media type, lower-cased and trimmed: "Text/HTML ; charset=utf-8"
            ' splits to "text/html " and ends as "text/html".
            Return requester.ContentType.ToLower().Split(New Char() {";"c})(0).TrimEnd(New Char() {})
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetContentLength(ByVal url As FilePath2, ByVal timeoutValue As Duration) As Long
        Try
            Dim requester As HttpRequester = New HttpRequester(CInt(timeoutValue))
            requester.SendRequest(RequestKind.HeadersOnly, url, Nothing)
            Return requester._contentLength
        Catch ex As Exception
            ' -1 marks failure, but a successful HEAD also yields -1 when the server sends no
            ' Content-Length.
            Return -1
        End Try
    End Function

    Private Function SendRequest(ByVal kind As RequestKind, ByVal url As FilePath2, ByVal requestContent As String) As Object
        ' Cleared first, so a failed call does not leave the type or length of an earlier one.
        Me.ContentType = ""
        Me._contentLength = 0
        Dim request As HttpWebRequest = CType(WebRequest.Create(CType(url, String)), HttpWebRequest)
        If NetworkState.UseProxy Then request.Proxy = CType(NetworkState.Proxy, IWebProxy)
        request.UserAgent = Me.UserAgent
        Select Case kind
            Case RequestKind.Xml, RequestKind.BinaryData
                ' Xml and binary requests send no Content-Type; Text requests, POSTs included,
                ' declare form encoding.
                request.ContentType = Nothing
            Case Else
                request.ContentType = "application/x-www-form-urlencoded"
        End Select
        request.Accept = "*/*"
        If Me.ExtraHeaders Is Nothing Then
            request.Headers.Add("Accept-Encoding", "gzip")
        Else
            For Each header As KeyValuePair(Of String, String) In Me.ExtraHeaders
                request.Headers.Add(header.Key, header.Value)
            Next
        End If
        request.AllowAutoRedirect = True
        If Not String.IsNullOrEmpty(Me.Username) Then
            ' With credentials, redirects are handled below, so each hop is sent again by this
            ' method with the same credentials, method and body.
            request.AllowAutoRedirect = False
            request.Credentials = New NetworkCredential(Me.Username, Me.Password)
        End If
        request.Timeout = CInt(Me.Timeout)
        If requestContent IsNot Nothing Then
            request.Method = "POST"
            ' The body is always UTF-8, and ContentLength must be set before the request stream is
            ' opened.
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(requestContent)
            request.ContentLength = bytes.Length
            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(bytes, 0, bytes.Length)
            End Using
        Else
            If kind <> RequestKind.HeadersOnly Then
                request.Method = "GET"
            Else
                request.Method = "HEAD"
            End If
            request.ContentLength = 0
        End If
        Try
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                ' Reachable only with automatic redirects off; 301, 302, 303 and 307 are handled
                ' as redirects here, while other status codes take the normal path.
                If Not request.AllowAutoRedirect AndAlso (response.StatusCode = HttpStatusCode.MovedPermanently OrElse response.StatusCode = HttpStatusCode.Found OrElse response.StatusCode = HttpStatusCode.SeeOther OrElse response.StatusCode = HttpStatusCode.TemporaryRedirect) Then
                    url = New FilePath2(response.Headers("Location"))
                    ' A 303 answer is followed with GET and no body.
                    If response.StatusCode = HttpStatusCode.SeeOther Then requestContent = Nothing
                Else
                    If Me.ProgressHandler IsNot Nothing Then Me.ProgressHandler.Invoke(0, Me._progressState)
                    Me.ContentType = response.ContentType
                    Me._contentLength = response.ContentLength
                    Me.RetryAfter = response.Headers("Retry-After")
                    ' HEAD requests stop once the header values are recorded.
                    If kind = RequestKind.HeadersOnly Then Return Nothing
                    Return Me.ReadResponse(response, kind)
                End If
            End Using
            ' Reached only after a redirect; the method and body are sent again to the Location
            ' URL, except after a 303. Hops are limited as for automatic redirects.
            If Me._redirectHops >= request.MaximumAutomaticRedirections Then Throw New WebException("Too many automatic redirections were attempted.", WebExceptionStatus.ProtocolError)
            ' With MaximumAutomaticRedirections at its default of 50, the 51st manual hop throws
            ' instead of recursing.
            Me._redirectHops += 1
            Try
                Return Me.SendRequest(kind, url, requestContent)
            Finally
                ' Restored so the counter reflects only the current chain, even when the nested
                ' call throws.
                Me._redirectHops -= 1
            End Try
        Catch ex As WebException
            ' Timeouts, name-resolution failures and other errors without a response object are
            ' rethrown regardless of _throwOnError.
            If Not Me._throwOnError OrElse ex.Response Is Nothing Then Throw
            Return Me.ReadResponse(CType(ex.Response, HttpWebResponse), kind)
        Catch ex As ThreadAbortException
            ' The request is aborted and the runtime rethrows ThreadAbortException at the end of
            ' this Catch.
            request.Abort()
        End Try
        Return Nothing
    End Function

    Private Function ReadResponse(ByVal response As HttpWebResponse, ByVal kind As RequestKind) As Object
        ' Set again here because error responses come straight from the WebException path without
        ' passing through SendRequest's header recording.
        Me.ContentType = response.ContentType
        Me._contentLength = response.ContentLength
        Using responseStream As Stream = response.GetResponseStream()
            Dim textEncoding As Encoding
            ' A Content-Encoding that names a text encoding takes precedence; TryGetEncoding
            ' returns Nothing for names it does not know, such as deflate.
            If Not String.IsNullOrEmpty(response.ContentEncoding) AndAlso String.Compare(response.ContentEncoding, "gzip", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso TryGetEncoding(response.ContentEncoding) IsNot Nothing Then
                textEncoding = TryGetEncoding(response.ContentEncoding)
            ElseIf kind = RequestKind.Xml OrElse Not String.IsNullOrEmpty(Me.ContentType) AndAlso (Me.ContentType.StartsWith("text/xml", StringComparison.OrdinalIgnoreCase) OrElse Me.ContentType.StartsWith("application/xml", StringComparison.OrdinalIgnoreCase) OrElse Me.ContentType.StartsWith("application/json", StringComparison.OrdinalIgnoreCase)) Then
                textEncoding = Encoding.UTF8
            ElseIf Not String.IsNullOrEmpty(response.CharacterSet) Then
                ' Charset from the Content-Type header; an unknown name throws out of this method.
                textEncoding = Encoding.GetEncoding(response.CharacterSet)
            Else
                textEncoding = _defaultEncoding
            End If
            Dim total As Integer = 0
            ' The declared length sizes the output buffer and is the divisor for progress; a
            ' length of -1 or 0 falls back to 4096.
            Dim bufferSize As Integer = CInt(Me._contentLength)
            If bufferSize <= 0 Then bufferSize = 4096
            Dim buffer(4095) As Byte
            Dim data As Byte()
            Dim lastProgress As Double = 0
            If String.Compare(response.ContentEncoding, "gzip", StringComparison.OrdinalIgnoreCase) = 0 Then
                Dim gzip As GZipStream = New GZipStream(responseStream, CompressionMode.Decompress)
                Try
                    ' Content-Length counts compressed bytes here, so twice that is reserved for
                    ' the expanded output; progress is not reported inside this loop.
                    Using output As MemoryStream = New MemoryStream(bufferSize * 2)
                        Do
                            Dim count As Integer = gzip.Read(buffer, 0, 4096)
                            If count = 0 Then Exit Do
                            output.Write(buffer, 0, count)
                            total += count
                        Loop
                        ' GetBuffer returns the whole internal array, which can be longer than
                        ' total, so only the first total bytes are used from here on.
                        data = output.GetBuffer()
                    End Using
                Finally
                    DirectCast(gzip, IDisposable).Dispose()
                End Try
            Else
                Using output As MemoryStream = New MemoryStream(bufferSize)
                    Do
                        ' Reports only with a known length and in steps above 5%: for 100,000
                        ' bytes read in full 4096-byte chunks, 4096 gives 0.041 and is skipped,
                        ' and 8192 gives 0.082 and is reported.
                        If Me.ProgressHandler IsNot Nothing AndAlso Me._contentLength > 0 Then
                            Dim progress As Double = total / bufferSize
                            If progress > 1 Then progress = 1
                            If progress - lastProgress > 0.05 Then
                                ' Handler errors are swallowed so a faulty callback cannot stop
                                ' the download.
                                Try
                                    Me.ProgressHandler.Invoke(progress, Me._progressState)
                                Catch ex As Exception
                                End Try
                                lastProgress = progress
                            End If
                        End If
                        Dim count As Integer = responseStream.Read(buffer, 0, 4096)
                        If count = 0 Then Exit Do
                        output.Write(buffer, 0, count)
                        total += count
                    Loop
                    data = output.GetBuffer()
                End Using
            End If
            If Me.ProgressHandler IsNot Nothing Then
                Try
                    Me.ProgressHandler.Invoke(1, Me._progressState)
                Catch ex As Exception
                End Try
            End If
            Select Case kind
                Case RequestKind.Xml, RequestKind.Text
                    ' A UTF-16 little-endian (FF FE), UTF-16 big-endian (FE FF) or UTF-8
                    ' byte-order mark overrides the chosen encoding and is stripped from the text.
                    If total > 1 AndAlso data(0) = 255 AndAlso data(1) = 254 Then
                        Return Encoding.Unicode.GetString(data, 2, total - 2)
                    End If
                    If total > 1 AndAlso data(0) = 254 AndAlso data(1) = 255 Then
                        Return Encoding.BigEndianUnicode.GetString(data, 2, total - 2)
                    End If
                    If total > 2 AndAlso data(0) = 239 AndAlso data(1) = 187 AndAlso data(2) = 191 Then
                        Return Encoding.UTF8.GetString(data, 3, total - 3)
                    End If
                    Dim text As String = textEncoding.GetString(data, 0, total)
                    ' Only bodies that start with "<" and are not HTML are parsed, and only the
                    ' XML declaration is read: encoding="ISO-8859-1" there re-decodes the bytes
                    ' with that encoding.
                    If kind = RequestKind.Xml AndAlso Not String.IsNullOrEmpty(text) AndAlso text.Chars(0) = "<"c AndAlso Not text.StartsWith("<!DOCTYPE html", StringComparison.OrdinalIgnoreCase) Then
                        Try
                            Dim reader As XmlTextReader = New XmlTextReader(text, XmlNodeType.Document, Nothing)
                            Try
                                ' DTDs are ignored and no external resources are resolved while
                                ' the declaration is read.
                                reader.DtdProcessing = DtdProcessing.Ignore
                                reader.XmlResolver = Nothing
                                If reader.Read() AndAlso reader.NodeType = XmlNodeType.XmlDeclaration Then
                                    Dim declaredEncoding As String = reader.GetAttribute("encoding")
                                    If Not String.IsNullOrEmpty(declaredEncoding) AndAlso String.Compare(declaredEncoding, "utf-8", StringComparison.OrdinalIgnoreCase) <> 0 Then
                                        Return Encoding.GetEncoding(declaredEncoding).GetString(data, 0, total)
                                    End If
                                End If
                            Finally
                                DirectCast(reader, IDisposable).Dispose()
                            End Try
                        Catch ex As Exception
                        End Try
                    End If
                    ' A parse error or unknown declared encoding leaves this text as the result.
                    Return text
                Case RequestKind.BinaryData
                    ' ByteBuffer carries total as the real length, since the array can be larger.
                    Return New ByteBuffer(data, total)
            End Select
        End Using
        Return Nothing
    End Function

    Private Shared Function TryGetEncoding(ByVal name As String) As Encoding
        Try
            Return Encoding.GetEncoding(name)
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

    Private Shared Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal errors As SslPolicyErrors) As Boolean
        ' Accepts a server certificate only when there are no SSL policy errors.
        Return errors = SslPolicyErrors.None
    End Function

    Private Enum RequestKind
        HeadersOnly
        Xml
        Text
        BinaryData
    End Enum

End Class
