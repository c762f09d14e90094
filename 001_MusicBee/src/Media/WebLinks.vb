' Builds links for a music item on public sites. GetQueryWebLink makes a search or artist page
' from its first parameter and falls back to GetHomeWebLink's home page when no parameters are
' given. Wikipedia links use the application locale as the language subdomain.
Imports System

Namespace Media
    Class WebLinks

#Region "Public Shared Functions"
        ''' <summary>
        ''' Only the listed hosts have a home page; any other host leaves the Select and returns the
        ''' function's default value.
        ''' </summary>
        Public Shared Function GetHomeWebLink(ByVal host As WebHost) As Url
            Select Case host
                Case WebHost.Google, WebHost.GoogleNews
                    Return New Url("http://www.google.com/")
                Case WebHost.HypeMachine
                    Return New Url("http://hypem.com/")
                Case WebHost.LastFm
                    Return New Url("http://www.last.fm/")
                Case WebHost.Wikipedia
                    Return New Url("http://" & Settings.EnvironmentSettings.Locale & ".wikipedia.org/")
                Case WebHost.WikipediaEnglish
                    Return New Url("http://en.wikipedia.org/")
            End Select
        End Function
        Public Shared Function GetQueryWebLink(ByVal host As WebHost, ByVal ParamArray parameters() As String) As Url
            If parameters.Length = 0 Then
                Return GetHomeWebLink(host)
            End If
            ' Only the first parameter is used; Nothing becomes an empty term, and the term is
            ' escaped with Uri.EscapeDataString before going into the link.
            If parameters(0) Is Nothing Then parameters(0) = ""
            Select Case host
                Case WebHost.HypeMachine
                    Return New Url("http://hypem.com/search/" & Uri.EscapeDataString(parameters(0)))
                Case WebHost.Google
                    ' Google and Google News wrap the term in double quotes so it is searched as
                    ' an exact phrase.
                    Return New Url("http://www.google.com/musicsearch?q=" & Uri.EscapeDataString("""" & parameters(0)) & """")
                Case WebHost.GoogleNews
                    Return New Url("http://news.google.com/news?q=" & Uri.EscapeDataString("""" & parameters(0)) & """")
                Case WebHost.Facebook
                    Return New Url("http://apps.facebook.com/ilike/artist/" & Uri.EscapeDataString(parameters(0)))
                Case WebHost.LastFm
                    Dim lastFmUrl As String = "http://www.last.fm"
                    ' When the interface is localised, the listed locale codes select the last.fm
                    ' country domain for that code, and "zh" selects its Chinese site; any other
                    ' locale keeps the default domain.
                    If Localisation.IsLocalised Then
                        Select Case Settings.EnvironmentSettings.Locale
                            Case "de", "es", "fr", "it", "jp", "pl", "pt", "ru", "sv", "tr"
                                lastFmUrl = "http://www.lastfm." & Settings.EnvironmentSettings.Locale
                            Case "zh"
                                lastFmUrl = "http://cn.last.fm"
                        End Select
                    End If
                    Return New Url(lastFmUrl & "/music/" & Uri.EscapeDataString(parameters(0)))
                Case WebHost.YouTube
                    Return New Url("http://www.youtube.com/results?search_query=" & Uri.EscapeDataString(parameters(0)))
                Case WebHost.Wikipedia
                    Return New Url("http://" & Settings.EnvironmentSettings.Locale & ".wikipedia.org/wiki/Special:Search?search=" & Uri.EscapeDataString(parameters(0)))
                Case WebHost.WikipediaEnglish
                    Return New Url("http://en.wikipedia.org/wiki/Special:Search?search=" & Uri.EscapeDataString(parameters(0)))
            End Select
        End Function
#End Region

    End Class
End Namespace
