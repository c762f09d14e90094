' Builds readable summaries and runs the ordering dialog for the web providers used for lyrics,
' tags and genres. Each Configure method builds the list of allowed hosts (built-ins, then plugin
' hosts) and passes a provider list to ConfigureProviderList. On OK, ConfigureProviderList clears
' that list and refills it. GetProviderList turns a list into a numbered, semicolon-separated
' line.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace Media
    Friend Class MetadataHelper

#Region "Providers"

#Region "Lyrics"

        Public Shared Function GetLyricsProviderList() As String
            Return GetProviderList(False, Settings.TaggingSettings.Lyrics.Providers)
        End Function

        Public Shared Function ConfigureLyricProviderList(ByVal owner As Form) As DialogResult
            ' Built-in lyrics hosts come first, followed by plugin hosts. On OK the settings list
            ' is rewritten in place.
            Dim allowableProviders As New List(Of WebHost)(New WebHost() {WebHost.LyricWiki, WebHost.GraceNote, WebHost.ChartLyrics, WebHost.LoloLyrics})
            allowableProviders.AddRange(PluginManager.LyricProviderHosts)
            Return ConfigureProviderList(owner, Localisation.GetTranslation("Main.msg.Lyrics", "Lyrics Providers"), Localisation.GetTranslation("Main.msg.lyar", "enable and order the priority where lyrics are retrieved from:"), allowableProviders.ToArray, Settings.TaggingSettings.Lyrics.Providers)
        End Function

#End Region

#Region "MetaData"

        ''' <summary>
        ''' Tag providers are listed before genre providers in one numbered sequence; tagging=True
        ''' marks LastFm as supplying genres.
        ''' </summary>
        Public Shared Function GetMetadataProviderList() As String
            Dim providers As New List(Of WebHost)
            providers.AddRange(Settings.TaggingSettings.MetaData.TagProviders)
            providers.AddRange(Settings.TaggingSettings.MetaData.GenreProviders)
            Return GetProviderList(True, providers)
        End Function

        ''' <summary>
        ''' Tag and genre providers are edited together as a single combined list. On OK, LastFm
        ''' goes to the genre list and every other host to the tag list. If no tag provider is left,
        ''' MusicBrainz and FreeDb are restored. On any other result the settings are left as they
        ''' were.
        ''' </summary>
        Public Shared Function ConfigureMetadataProviderList(ByVal owner As Form) As DialogResult
            Dim allProviders As New List(Of WebHost)
            allProviders.AddRange(Settings.TaggingSettings.MetaData.TagProviders)
            allProviders.AddRange(Settings.TaggingSettings.MetaData.GenreProviders)
            Dim allowableProviders As New List(Of WebHost)(New WebHost() {WebHost.MusicBrainz, WebHost.GraceNote, WebHost.FreeDb, WebHost.LastFm})
            allowableProviders.AddRange(PluginManager.TagProviderHosts)
            Dim dialogResult As DialogResult = ConfigureProviderList(owner, Localisation.GetTranslation("Main.msg.Tag", "Tag Providers"), Localisation.GetTranslation("Main.msg.taar", "enable and order the priority where tags are retrieved from:"), allowableProviders.ToArray, allProviders)
            If dialogResult = DialogResult.OK Then
                Settings.TaggingSettings.MetaData.TagProviders.Clear()
                Settings.TaggingSettings.MetaData.GenreProviders.Clear()
                For i As Integer = 0 To allProviders.Count - 1
                    Select Case allProviders(i)
                        Case WebHost.LastFm : Settings.TaggingSettings.MetaData.GenreProviders.Add(allProviders(i))
                        Case Else : Settings.TaggingSettings.MetaData.TagProviders.Add(allProviders(i))
                    End Select
                Next
                If Settings.TaggingSettings.MetaData.TagProviders.Count = 0 Then
                    Settings.TaggingSettings.MetaData.TagProviders.Add(WebHost.MusicBrainz)
                    Settings.TaggingSettings.MetaData.TagProviders.Add(WebHost.FreeDb)
                End If
            End If
            Return dialogResult
        End Function

#End Region

        ''' <summary>
        ''' Example: [LastFm, MusicBrainz] with tagging gives "1. &lt;LastFm name&gt; (genres); 2.
        ''' &lt;MusicBrainz name&gt;". An empty list gives an empty string.
        ''' </summary>
        Public Shared Function GetProviderList(ByVal tagging As Boolean, ByVal providers As List(Of WebHost)) As String
            Dim providerList As String = ""
            For i As Integer = 0 To providers.Count - 1
                If i > 0 Then providerList &= "; "
                Dim providerText As String = MetadataProvider.ToString(providers(i))
                If tagging Then
                    Select Case providers(i)
                        Case WebHost.LastFm : providerText &= " (genres)"
                    End Select
                End If
                providerList &= CStr(i + 1) & ". " & providerText
            Next
            Return providerList
        End Function

        ''' <summary>
        ''' Enabled providers come first in their current order, followed by the remaining allowed
        ''' hosts, unchecked, in allProviders order. A configured host that is not allowed is not
        ''' shown, so it is lost on OK. A repeated host appears only once, because its first match
        ''' removes it from availableProviders.
        ''' </summary>
        Public Shared Function ConfigureProviderList(ByVal owner As Form, ByVal title As String, ByVal prompt As String, ByVal allProviders As WebHost(), ByVal providers As List(Of WebHost)) As DialogResult
            Using listSortDialog As New ListSortDialog(New Drawing.Point(owner.Left + 100, owner.Top + 50))
                Dim availableProviders As New List(Of WebHost)(allProviders)
                Dim checkedItems(allProviders.Length - 1) As CheckedItem
                Dim itemCount As Integer = 0
                For Each provider As WebHost In providers
                    If availableProviders.Contains(provider) Then
                        availableProviders.Remove(provider)
                        checkedItems(itemCount) = New CheckedItem(True, New MetadataProvider(provider))
                        itemCount += 1
                    End If
                Next
                Dim availableProvidersIndex As Integer = 0
                ' Exactly allProviders.Length - itemCount unused hosts remain, so this fills the
                ' rest of the array.
                For i As Integer = itemCount To allProviders.Length - 1
                    checkedItems(i) = New CheckedItem(False, New MetadataProvider(availableProviders(availableProvidersIndex)))
                    availableProvidersIndex += 1
                Next
                listSortDialog.Load(title, prompt, checkedItems)
                Dim result As DialogResult = listSortDialog.ShowDialog(owner)
                ' On OK the caller's list is cleared and refilled in place with the checked hosts,
                ' in checkedItems array order. On Cancel the list is left untouched.
                If result = DialogResult.OK Then
                    providers.Clear()
                    For i As Integer = 0 To allProviders.Length - 1
                        If checkedItems(i).Checked Then providers.Add(CType(checkedItems(i).Value, MetadataProvider).Host)
                    Next
                End If
                Return result
            End Using
        End Function

#End Region

    End Class
End Namespace
