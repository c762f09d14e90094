Imports System.IO

Namespace Media

  ''' <summary>
  ''' A read-only stream of a web file: each instance opens its own GET connection to the url and
  ''' reads the response as it arrives. It cannot seek.
  ''' </summary>
  Friend NotInheritable Class ConnectStream
    Inherits Stream

    ''' <summary>
    ''' The response is kept so that Dispose can close it after the stream it owns. Dispose sets
    ''' both fields to Nothing, so a second Dispose does nothing.
    ''' </summary>
    Private response As System.Net.WebResponse
    Private responseStream As Stream
    ''' <summary>
    ''' Read once from the response headers in the constructor and never updated as bytes arrive.
    ''' </summary>
    Private ReadOnly contentLength As Long
    ''' <summary>
    ''' Counts the bytes Read has returned. Position reports this count because the stream has no
    ''' other notion of place.
    ''' </summary>
    Private bytesRead As Long

    ''' <summary>
    ''' The whole request runs here. GetResponse blocks until headers arrive or the 20000 ms timeout
    ''' passes. Any exception it throws leaves New, so there is no instance and nothing to dispose.
    ''' </summary>
    Public Sub New(url As Url)
      Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(New Uri(CStr(url)))
      request.Method = "GET"
      request.Timeout = 20000
      Me.response = request.GetResponse()
      Me.contentLength = Me.response.ContentLength
      Me.responseStream = Me.response.GetResponseStream()
    End Sub

    Public Overrides ReadOnly Property CanRead As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property CanSeek As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property CanWrite As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' The length the server announced, or -1 when it gave none.
    ''' </summary>
    Public Overrides ReadOnly Property Length As Long
      Get
        Return Me.contentLength
      End Get
    End Property

    Public Overrides Property Position As Long
      Get
        Return Me.bytesRead
      End Get
      Set(value As Long)
        Throw New NotSupportedException()
      End Set
    End Property

    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
      ' Like any network stream, this can return fewer bytes than count, and returns 0 at the end
      ' of the response. Callers must loop until they get 0.
      Dim n As Integer = Me.responseStream.Read(buffer, offset, count)
      Me.bytesRead += n
      Return n
    End Function

    ''' <summary>
    ''' Nothing is ever written, so Flush has nothing to do. It stays empty and does not throw, so
    ''' generic stream code that calls it still works.
    ''' </summary>
    Public Overrides Sub Flush()
    End Sub

    Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
      Throw New NotSupportedException()
    End Function

    Public Overrides Sub SetLength(value As Long)
      Throw New NotSupportedException()
    End Sub

    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
      Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' The response stream is closed before the response that owns it. The If guards let Dispose
    ''' run again safely after the fields are set to Nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
      If disposing Then
        If Me.responseStream IsNot Nothing Then Me.responseStream.Dispose() : Me.responseStream = Nothing
        If Me.response IsNot Nothing Then Me.response.Close() : Me.response = Nothing
      End If
      MyBase.Dispose(disposing)
    End Sub
  End Class

End Namespace
