' Identifies the web service a metadata result came from and turns host values into display names.
' Built-in hosts are fixed WebHost values, while plugins register names at run time in a shared
' list. That list pairs each name with a numeric id derived from its hash, and GetHostFromName,
' GetParentHost and ToString map between those ids, names and the Plugin family.
Imports System.Collections.Generic

Namespace Media

    Friend Structure MetadataProvider

#Region "Declarations"
        Public Host As WebHost

        ''' <summary>
        ''' Shared by all instances and only appended to; lookups scan from the end, so the newest
        ''' entry with a matching name or id wins.
        ''' </summary>
        Private Shared pluginHosts As New List(Of KeyValuePair(Of Integer, String))
#End Region

#Region "Constructors"
        Public Sub New(ByVal host As WebHost)
            Me.Host = host
        End Sub
#End Region

#Region "Public Shared Functions"
        Public Shared Sub AddHost(ByVal name As String)
            ' The id is 1000 plus (|hash| - 1000) Mod 2147482647, using a case-insensitive hash so
            ' names differing only in case share an id. For example, |hash| = 5000 gives 5000, and
            ' any |hash| of at least 1000 lands in 1000 to 2147483646.
            pluginHosts.Add(New KeyValuePair(Of Integer, String)(1000 + CInt((Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(name)) - 1000) Mod 2147482647L), name))
        End Sub
        Public Shared Function GetHostFromName(ByVal name As String) As WebHost
            ' Matches ignoring case; a name never registered leaves the loop and returns WebHost's
            ' default value.
            For index As Integer = pluginHosts.Count - 1 To 0 Step -1
                If String.Compare(pluginHosts(index).Value, name, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Return CType(pluginHosts(index).Key, WebHost)
                End If
            Next
        End Function
        Public Shared Function GetParentHost(ByVal host As WebHost) As WebHost
            ' Every id from 1000 upward counts as the Plugin family, so any two plugin hosts
            ' compare equal in IsInSameHostFamily.
            Return If(host >= 1000, WebHost.Plugin, host)
        End Function
        Public Shared Function IsInSameHostFamily(ByVal host1 As WebHost, ByVal host2 As WebHost) As Boolean
            Return GetParentHost(host1) = GetParentHost(host2)
        End Function
#End Region

#Region "Public Functions"
        Public Overrides Function ToString() As String
            Return ToString(Me.Host)
        End Function
#End Region

#Region "Public Shared Functions"
        Public Overloads Shared Function ToString(ByVal host As WebHost) As String
            Select Case host
                Case WebHost.LyrDb
                    Return "LYRDB"
                Case WebHost.LyricWiki
                    Return "LyricWiki"
                Case WebHost.ChartLyrics
                    Return "chartLyrics.com"
                Case WebHost.LoloLyrics
                    Return "LoloLyrics"
                Case WebHost.LastFm
                    Return "last.fm"
                Case WebHost.MusicBrainz
                    Return "MusicBrainz"
                Case WebHost.FreeDb
                    Return "freeDB"
                Case WebHost.GoogleArtwork
                    Return "google"
                Case WebHost.ItunesArtwork
                    Return "iTunes Store"
                Case WebHost.GraceNote
                    Return "Gracenote"
                Case WebHost.Plugin
                    Return "MusicBee Plugin"
                ' Registered plugin ids return the name they were added with, or Nothing when no
                ' entry matches.
                Case Is > 1000
                    For index As Integer = pluginHosts.Count - 1 To 0 Step -1
                        If pluginHosts(index).Key = host Then
                            Return pluginHosts(index).Value
                        End If
                    Next
                    Return Nothing
                Case Else
                    ' Other built-in hosts get their enum name in lower case with ".com" appended.
                    Return host.ToString.ToLower & ".com"
            End Select
        End Function
#End Region

    End Structure
End Namespace
