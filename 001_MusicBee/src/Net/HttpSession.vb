Imports System.IO
Imports System.Net

Namespace Net

  ''' <summary>
  ''' The program's proxy setting, applied to every web request it makes.
  ''' </summary>
  Friend NotInheritable Class ConnectionManager
    ''' <summary>
    ''' Read by ApplyProxy on every request that HttpSession creates. Both this flag and Proxy must
    ''' be set; otherwise the request keeps the proxy HttpWebRequest picks by default.
    ''' </summary>
    Public Shared UseProxy As Boolean
    Public Shared Proxy As WebProxy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reports only that some network interface is up. No server is contacted, so this can be True
    ''' when no site is reachable.
    ''' </summary>
    Public Shared Function IsInternetConnected() As Boolean
      Return NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
    End Function

    Friend Shared Sub ApplyProxy(ByVal request As HttpWebRequest)
      If UseProxy AndAlso Proxy IsNot Nothing Then request.Proxy = Proxy
    End Sub
  End Class

  ''' <summary>
  ''' Web requests made with a time-out, optional credentials and progress reports: the text, xml,
  ''' bytes or stream at a url, optionally posting data.
  ''' </summary>
  Friend Class HttpSession
    ''' <summary>
    ''' CInt turns this into the milliseconds handed to HttpWebRequest, so the default of 15000
    ''' waits 15 seconds. Zero or less leaves the library's own time-outs in place.
    ''' </summary>
    Public Timeout As Duration = CType(15000, Duration)
    Public Username As String
    Public UserAgent As String
    Public Password As String
    ''' <summary>
    ''' Called only by RequestStream, once per chunk read, with the percentage so far and with
    ''' ProgressChangeCallerParameters passed back unchanged.
    ''' </summary>
    Public ProgressChangeHandler As ProgressChangeDelegate
    Public ProgressChangeCallerParameters As Object

    Public Sub New()
    End Sub

    Public Sub New(ByVal timeout As Integer)
      Me.Timeout = CType(timeout, Duration)
    End Sub

    ''' <summary>
    ''' Every request goes through here, so the time-out, decompression, user agent, credentials and
    ''' proxy apply to GET, POST and HEAD alike. The url is trimmed first, so stray spaces around a
    ''' pasted address do not reach WebRequest.Create.
    ''' </summary>
    Private Function CreateRequest(ByVal url As Url, ByVal method As String) As HttpWebRequest
      Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url.Location.Trim()), HttpWebRequest)
      request.Method = method
      Dim milliSeconds As Integer = CInt(Timeout)
      If milliSeconds > 0 Then
        request.Timeout = milliSeconds
        request.ReadWriteTimeout = milliSeconds
      End If
      request.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
      If UserAgent IsNot Nothing Then request.UserAgent = UserAgent
      ' Credentials are sent only when a user name is set. Password may be Nothing.
      If Not String.IsNullOrEmpty(Username) Then request.Credentials = New NetworkCredential(Username, Password)
      ConnectionManager.ApplyProxy(request)
      Return request
    End Function

    Private Function GetResponse(ByVal url As Url, ByVal postData As String) As HttpWebResponse
      ' Any postData, even an empty string, makes the request a POST. Only Nothing gives a GET.
      Dim request As HttpWebRequest = CreateRequest(url, If(postData Is Nothing, "GET", "POST"))
      If postData IsNot Nothing Then
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(postData)
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = bytes.Length
        ' The body must be written and its stream closed before GetResponse is called. GetResponse
        ' throws a WebException for error statuses, and that exception reaches the caller.
        Using stream As Stream = request.GetRequestStream()
          stream.Write(bytes, 0, bytes.Length)
        End Using
      End If
      Return DirectCast(request.GetResponse(), HttpWebResponse)
    End Function

    ''' <summary>
    ''' Reads the whole response into memory, reporting progress as it goes when a handler is set.
    ''' </summary>
    Public Function RequestStream(ByVal url As Url, Optional ByVal postData As String = Nothing) As Stream
      Using response As HttpWebResponse = GetResponse(url, postData)
        Using source As Stream = response.GetResponseStream()
          Dim result As New MemoryStream()
          Dim buffer(65535) As Byte
          Dim total As Long = response.ContentLength
          Do
            Dim count As Integer = source.Read(buffer, 0, buffer.Length)
            If count <= 0 Then Exit Do
            result.Write(buffer, 0, count)
            ' No progress is reported when the server sends no length, because ContentLength is
            ' then -1. With 131072 bytes expected and 32768 read so far, the handler gets 25.0.
            If ProgressChangeHandler IsNot Nothing AndAlso total > 0 Then ProgressChangeHandler(result.Length * 100.0 / total, ProgressChangeCallerParameters)
          Loop
          ' The response is closed on return, but the memory stream stays open and belongs to the
          ' caller. Rewinding it lets the caller read from the start.
          result.Position = 0
          Return result
        End Using
      End Using
    End Function

    Public Function RequestData(ByVal url As Url, Optional ByVal postData As String = Nothing) As BufferedData
      ' The cast holds because RequestStream returns a MemoryStream. ToArray copies the whole
      ' content whatever the stream's position.
      Using stream As MemoryStream = DirectCast(RequestStream(url, postData), MemoryStream)
        Return New BufferedData(stream.ToArray())
      End Using
    End Function

    Public Function RequestString(ByVal url As Url, Optional ByVal postData As String = Nothing) As String
      Using response As HttpWebResponse = GetResponse(url, postData)
        Dim encoding As Text.Encoding = Text.Encoding.UTF8
        ' An unknown charset name makes GetEncoding throw ArgumentException, which is ignored, so
        ' UTF-8 stays in use. A known name such as "ISO-8859-1" switches decoding to Latin-1.
        If Not String.IsNullOrEmpty(response.CharacterSet) Then
          Try
            encoding = Text.Encoding.GetEncoding(response.CharacterSet)
          Catch ex As ArgumentException
          End Try
        End If
        Using reader As New StreamReader(response.GetResponseStream(), encoding)
          Return reader.ReadToEnd()
        End Using
      End Using
    End Function

    Public Function RequestXml(ByVal url As Url, Optional ByVal postData As String = Nothing) As String
      Return RequestString(url, postData)
    End Function

    ''' <summary>
    ''' A throwaway session carries only the time-out. HEAD requests therefore get no user agent and
    ''' no credentials, but they still get the shared proxy.
    ''' </summary>
    Private Shared Function RequestHead(ByVal url As Url, ByVal timeout As Duration) As HttpWebResponse
      Dim session As New HttpSession With {.Timeout = timeout}
      Return DirectCast(session.CreateRequest(url, "HEAD").GetResponse(), HttpWebResponse)
    End Function

    Public Shared Function RequestMimeType(ByVal url As Url, Optional ByVal timeout As Duration = Nothing) As String
      Using response As HttpWebResponse = RequestHead(url, timeout)
        Dim contentType As String = response.ContentType
        Dim separator As Integer = contentType.IndexOf(";"c)
        ' The media type is cut at the first semicolon and trimmed, so "text/html; charset=utf-8"
        ' gives "text/html".
        Return If(separator = -1, contentType, contentType.Substring(0, separator)).Trim()
      End Using
    End Function

    ''' <summary>The size the server gives for the url; -1 (unknown) when it gives none or refuses the request.</summary>
    Public Shared Function RequestContentLength(ByVal url As Url, ByVal timeout As Duration) As Long
      ' Only a WebException becomes -1. Other exceptions, such as those from a malformed url,
      ' still reach the caller.
      Try
        Using response As HttpWebResponse = RequestHead(url, timeout)
          Return response.ContentLength
        End Using
      Catch ex As WebException
        Return -1
      End Try
    End Function

    Public Shared Function RequestDateModified(ByVal url As Url, ByVal timeout As Duration) As Date
      Using response As HttpWebResponse = RequestHead(url, timeout)
        ' HttpWebResponse.LastModified gives the current time when the server sends no
        ' Last-Modified header, so a missing header reads as a change made just now.
        Return response.LastModified
      End Using
    End Function
  End Class

End Namespace
