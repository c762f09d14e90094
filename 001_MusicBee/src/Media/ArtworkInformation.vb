' Carries one artwork lookup's result between callers: the web host that supplied it, the artist,
' album and title searched for, the image bytes, the hosts already tried without success, and an
' untyped value passed through for the caller.
Namespace Media
    Class ArtworkInformation

#Region "Declarations"
        Public Host As WebHost
        Public Artist As String
        Public Album As String
        Public Title As String
        Public ImageData As BufferedData
        Public FailedHosts As List(Of WebHost)
        Public CallerParameters As Object
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Only ImageData is set here; every other field keeps its default value.
        ''' </summary>
        Public Sub New(ByVal imageData As BufferedData)
            Me.ImageData = imageData
        End Sub

        Public Sub New(ByVal host As WebHost, ByVal artist As String, ByVal album As String, ByVal title As String, ByVal imageData As BufferedData, ByVal failedHosts As List(Of WebHost))
            Me.Host = host
            Me.Artist = artist
            Me.Album = album
            Me.Title = title
            Me.ImageData = imageData
            Me.FailedHosts = failedHosts
        End Sub
#End Region

    End Class
End Namespace
