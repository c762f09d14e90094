''' <summary>
''' Maps artwork and lyrics source kinds to display names, and lets plugins register names under ids
''' derived from a hash. A shared list holds these names, so RegisterProviderName must run before
''' ParseProvider or GetProviderDisplayName can resolve a plugin id. NormalizeProvider treats every
''' id of 1000 or more as Plugin when comparing.
''' </summary>
Friend Structure ProviderEntry

  Public Provider As ArtworkSourceKind
  Private Shared ReadOnly PluginNames As New List(Of KeyValuePair(Of Integer, String))()

  Public Sub New(ByVal source As ArtworkSourceKind)
    Me.Provider = source
  End Sub
  Public Shared Sub RegisterProviderName(ByVal name As String)
    ' The id comes from a case-insensitive hash: a hash of 5000 gives (5000 - 1000) Mod 2147482647
    ' = 4000, so the id is 5000. Registering the same name again appends another entry.
    PluginNames.Add(New KeyValuePair(Of Integer, String)(1000 + CInt((Math.Abs(StringComparer.OrdinalIgnoreCase.GetHashCode(name)) - 1000) Mod 2147482647L), name))
  End Sub
  Public Shared Function ParseProvider(ByVal name As String) As ArtworkSourceKind
    ' Scanning from the end lets the latest entry for a name win; with no match the enum's zero
    ' value is returned.
    For i = PluginNames.Count - 1 To 0 Step -1
      If String.Compare(PluginNames(i).Value, name, StringComparison.OrdinalIgnoreCase) = 0 Then Return CType(PluginNames(i).Key, ArtworkSourceKind)
    Next
    Return Nothing
  End Function
  Public Shared Function NormalizeProvider(ByVal id As ArtworkSourceKind) As ArtworkSourceKind
    If id >= 1000 Then Return ArtworkSourceKind.Plugin
    Return id
  End Function
  Public Shared Function AreSameProvider(ByVal s1 As ArtworkSourceKind, ByVal s2 As ArtworkSourceKind) As Boolean
    If NormalizeProvider(s1) = NormalizeProvider(s2) Then Return True
    Return False
  End Function
  Public Overrides Function ToString() As String
    Return GetProviderDisplayName(Provider)
  End Function
  Public Shared Function GetProviderDisplayName(ByVal id As ArtworkSourceKind) As String
    Select Case id
      Case ArtworkSourceKind.LyricsLibPlain
        Return "LRC Lib"
      Case ArtworkSourceKind.LyricsLibSynch
        Return "LRC Lib (Synched Lyrics)"
      Case ArtworkSourceKind.LastFm
        Return "last.fm"
      Case ArtworkSourceKind.MusicBrainz
        Return "MusicBrainz"
      Case ArtworkSourceKind.BingArtwork
        Return "bing"
      Case ArtworkSourceKind.ItunesArtwork
        Return "iTunes Store"
      Case ArtworkSourceKind.Unknown
        Return "Unknown"
      Case ArtworkSourceKind.Plugin
        Return "MusicBee Plugin"
      Case Else
        If id >= 1000 Then
          For i = PluginNames.Count - 1 To 0 Step -1
            If PluginNames(i).Key = id Then Return PluginNames(i).Value
          Next
          Return Localiser.UnknownText
        Else
          ' Built-in ids with no case above fall back to their lower-cased enum name plus ".com".
          Return id.ToString().ToLower() & ".com"
        End If
    End Select
  End Function
End Structure
