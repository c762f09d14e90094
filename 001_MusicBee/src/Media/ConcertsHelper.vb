' Tracks which library artists have upcoming headline concerts, together with their website links,
' in an in-memory map and a binary cache file in the application data folder. Initialise loads the
' map from the cache. SetTouringArtists rebuilds the map from the concerts service, updates each
' cached file's touring flag and rewrites the cache when needed. GetArtistWebsiteUrl reads the
' map. Loading and refreshing happen only while the concerts RefreshCache setting is on.
Namespace Media
Class ConcertsHelper

    ''' <summary>
    ''' Keyed case-insensitively; stays Nothing until a load or a refresh assigns it.
    ''' </summary>
    Private Shared artists As Dictionary(Of String, Url)

    Public Shared Sub Initialise()
        Dim artistsCacheUrl As Url = GetArtistsCacheUrl()
        ' The cache is a sequence of length-prefixed string pairs, name then URL, ended by an
        ' empty string, as SetTouringArtists writes it.
        If Settings.ServicesConfiguration.Concerts.RefreshCache AndAlso Win32.NativeIO.File.Exists(artistsCacheUrl) Then
            Try
                Dim cachedArtists As New Dictionary(Of String, Url)(StringComparer.OrdinalIgnoreCase)
                Using fs As IO.FileStream = Win32.NativeIO.File.OpenReadStream(artistsCacheUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
                    Using br As IO.BinaryReader = New IO.BinaryReader(fs)
                        Do
                            Dim artistName As String = br.ReadString
                            If String.IsNullOrEmpty(artistName) Then Exit Do
                            cachedArtists.Add(artistName, New Url(br.ReadString))
                        Loop
                    End Using
                End Using
                ' Assigned only after the whole file reads without error; a read error or a
                ' duplicate name leaves the previous map in place.
                artists = cachedArtists
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when at least one cached file's touring flag changed; all exceptions are
    ''' swallowed, so an error before any flag changes gives False.
    ''' </summary>
    Public Shared Function SetTouringArtists() As Boolean
        Dim foundChanges As Boolean = False
        If Settings.ServicesConfiguration.Concerts.RefreshCache Then
            Try
                Dim touringArtists As Dictionary(Of String, Url)
                Dim touring As Boolean

                Dim artistsCacheUrl As Url = GetArtistsCacheUrl()

                touringArtists = New Dictionary(Of String, Url)(StringComparer.OrdinalIgnoreCase)
                WebServices.Concerts.RefreshCache()
                Dim libraryArtists As HashSet(Of String) = ArtistManager.GetDistinctArtists()

                For Each evnt As WebServices.ConcertEvent In WebServices.Concerts.GetEvents
                    For Each act As WebServices.ConcertPerformance In evnt.Performances
                        ' An artist counts only when billed as headliner and present in the
                        ' library; the first performance seen supplies the website.
                        If Not (act.IsHeadlineBilling AndAlso libraryArtists.Contains(act.ArtistName) _
                        AndAlso Not touringArtists.ContainsKey(act.ArtistName)) Then Continue For
                        touringArtists.Add(act.ArtistName, act.WebsiteUrl)
                    Next act
                Next evnt

                FileManager.ProcessCachedFiles(
                    Sub(files As IEnumerable(Of MediaFile))
                        For Each mFile As MediaFile In files
                            touring = touringArtists.ContainsKey(mFile(TagCode.Artist))
                            If touring <> mFile.IsArtistTouring Then
                                foundChanges = True
                                mFile.IsArtistTouring = touring
                            End If
                        Next mFile
                    End Sub)

                If foundChanges Then
                    FileManager.SetCacheDirty(True)
                End If
                ' The in-memory map always takes this check's artists and websites.
                artists = touringArtists

                ' Rewritten when flags changed or when the file does not exist yet, so the first
                ' refresh always creates it.
                If foundChanges OrElse Not Win32.NativeIO.File.Exists(artistsCacheUrl) Then
                    Try

                    Finally
                        Using fs As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(artistsCacheUrl, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 4096, False)
                            Using bw As IO.BinaryWriter = New IO.BinaryWriter(fs)
                                For Each kvp As KeyValuePair(Of String, Url) In touringArtists
                                    bw.Write(kvp.Key)
                                    bw.Write(kvp.Value.ToString)
                                Next kvp
                                ' An empty-string terminator, which Initialise stops on.
                                bw.Write(String.Empty)
                            End Using
                        End Using
                    End Try
                End If

            Catch
            End Try
        End If
        Return foundChanges
    End Function
    Public Shared Function GetArtistWebsiteUrl(ByVal artistName As String) As Url
        Dim websiteUrl As Url
        If artists Is Nothing OrElse Not artists.TryGetValue(artistName, websiteUrl) Then
            Return Url.Empty
        End If
        Return websiteUrl
    End Function
    Private Shared Function GetArtistsCacheUrl() As Url
        Return FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "SongkickArtists.dat")
    End Function

End Class
End Namespace
