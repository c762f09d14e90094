' Keeps a case-insensitive, process-wide map from an album or album-and-title key to saved
' soundtrack match data, and locates artwork for soundtrack albums. The shared constructor loads
' the map from a binary file in the settings folder once, and SaveMappings writes it back whole.
' GetMappingKey builds the keys that the lookup methods use. The artwork methods search the
' soundtrack pictures folder by sanitized album name, and SaveArtwork writes files under that same
' naming, so saved images are later found by FindMatchingFiles.
Imports System.Drawing.Imaging
Imports System.IO
Imports RenriLix.Media

Friend NotInheritable Class SoundtrackMappings

    Private Shared SavedSountrackMappingsFile As FilePath2 = TempFiles.ResolveFile(AppEnvironment.SettingsFolder, "SavedSountrackMappings.dat")
    Private Shared ReadOnly _SavedSountrackMappings As Dictionary(Of String, StringTriplet)
    ''' <summary>
    ''' The file holds a version number, five header values that are read and discarded, a count,
    ''' and then that many records. Any read error, including a duplicate key rejected by Add, is
    ''' swallowed and leaves whatever entries were loaded before it.
    ''' </summary>
    Shared Sub New()
        _SavedSountrackMappings = New Dictionary(Of String, StringTriplet)(StringComparer.OrdinalIgnoreCase)
        Try
            If FileServices.FileServices.FileService.FileExists(SavedSountrackMappingsFile) Then
                Using FS As FileStream = FileServices.FileServices.FileService.OpenRead(SavedSountrackMappingsFile, FileShare.Read, FileOptions.SequentialScan, False), Reader = New BinaryReader(FS)
                    Dim Version = Reader.ReadInt32
                    ' ReSharper disable once UnusedVariable
                    Dim NonAlbumSoundTrack = Reader.ReadInt32
                    ' ReSharper disable once UnusedVariable
                    Dim IsEveryAlbumVariousArtist = Reader.ReadBoolean
                    ' ReSharper disable once UnusedVariable
                    Dim MaxTrackCount = Reader.ReadInt32
                    ' ReSharper disable once UnusedVariable
                    Dim MinTrackCount = Reader.ReadInt32
                    ' ReSharper disable once UnusedVariable
                    Dim DontCreateCountThresh = Reader.ReadInt32
                    For J = 0 To Reader.ReadInt32 - 1
                        Dim NewMatch As New StringTriplet
                        NewMatch.PrimaryText = Reader.ReadString
                        NewMatch.TertiaryText = Reader.ReadString
                        ' Version 1 records have no secondary text, so it stays unset for them.
                        If Version >= 2 Then NewMatch.SecondaryText = Reader.ReadString()
                        _SavedSountrackMappings.Add(NewMatch.PrimaryText, NewMatch)
                    Next
                End Using
            End If
        Catch
        End Try
    End Sub
    Public Shared Function GetMappings() As Dictionary(Of String, StringTriplet)
        Return _SavedSountrackMappings
    End Function
    ''' <summary>
    ''' Always writes version 2 with zero or False placeholders for the five header values. Missing
    ''' tertiary or secondary text is written as an empty string, and any write failure is ignored.
    ''' </summary>
    Public Shared Sub SaveMappings()
        Try
            Using FS As FileStream = FileServices.FileServices.FileService.OpenWrite(SavedSountrackMappingsFile, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False), Writer = New BinaryWriter(FS)
                Writer.Write(2)
                Writer.Write(0) 'NonAlbumSoundTrack
                Writer.Write(False) 'IsEveryAlbumVariousArtist
                Writer.Write(0) 'MaxTrackCount
                Writer.Write(0) 'MinTrackCount
                Writer.Write(0) 'DontCreateCountThresh
                Writer.Write(_SavedSountrackMappings.Count)
                For Each MatchInfo In _SavedSountrackMappings.Values
                    Writer.Write(MatchInfo.PrimaryText)
                    Writer.Write(If(MatchInfo.TertiaryText, ""))
                    Writer.Write(If(MatchInfo.SecondaryText, ""))
                Next
            End Using
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' True only when an entry exists and has tertiary text, or has secondary text other than the
    ''' literal "null".
    ''' </summary>
    Public Shared Function HasMapping(key As String) As Boolean
        Dim match As StringTriplet = Nothing
        Return (_SavedSountrackMappings.TryGetValue(key, match) AndAlso (Not String.IsNullOrEmpty(match.TertiaryText) _
                OrElse (Not String.IsNullOrEmpty(match.SecondaryText) AndAlso match.SecondaryText <> "null")))
    End Function
    ''' <summary>
    ''' Needs an album, and then either a genre value matching one of the three words, or any image
    ''' in the soundtrack folder whose name starts with the sanitized album name.
    ''' </summary>
    Public Shared Function IsSoundtrack(track As MediaFile) As Boolean
        Dim tags() As String = track.GetTagValues(TagCode.Genre)
        Return track.HasAlbum() AndAlso (TextUtilities.ContainsWithin(tags, "Soundtrack", Integer.MaxValue) OrElse TextUtilities.ContainsWithin(tags, "Musical", Integer.MaxValue) OrElse TextUtilities.ContainsWithin(tags, "OST", Integer.MaxValue) OrElse FindMatchingFiles(track, True).Count > 0)
    End Function
    ''' <summary>
    ''' The comparison ignores case. With Artist "A", AlbumArtist "B", Album "X" and Title "Y", the
    ''' key is "X--Y"; if both artists match, it is just "X".
    ''' </summary>
    Public Shared Function GetMappingKey(track As MediaFile) As String
        If Not String.Equals(track.GetTagValue(TagCode.Artist), track.GetTagValue(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase) Then
            Return track.GetTagValue(TagCode.Album) & "--" & track.GetTagValue(TagCode.Title)
        Else
            Return track.GetTagValue(TagCode.Album)
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing when no entry exists; otherwise it returns the tertiary text, which may
    ''' itself be empty.
    ''' </summary>
    Public Shared Function GetMappedName(track As MediaFile) As String
        Dim match As StringTriplet = Nothing
        If Not _SavedSountrackMappings.TryGetValue(GetMappingKey(track), match) Then
            Return Nothing
        Else
            Return match.TertiaryText
        End If
    End Function

    ''' <summary>
    ''' Names differing only in extension or case collapse into one entry.
    ''' </summary>
    Public Shared Function GetLibraryFolderNames() As HashSet(Of String)
        Dim result = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each album As FilePath2 In FileServices.FileServices.FileSearch.EnumerateFiles(TagSettings.ArtworkSettings.GetSoundtrackPictures(), Nothing, FileServices.SearchOption.TopDirectoryOnly, False)
            result.Add(album.GetNameWithoutExtension())
        Next
        Return result
    End Function
    Public Shared Function FindMatchingFiles(track As MediaFile) As List(Of LocatedItem)
        Return FindMatchingFiles(track, False)
    End Function
    ''' <summary>
    ''' Only image files whose names start with the sanitized album are examined, and
    ''' singleTrackOnly returns the first one. If the artists differ, names starting with the
    ''' sanitized "album--title" count as exact matches, and any exact match replaces the other
    ''' results. Other names are skipped when "--" follows the album, and accepted only when nothing
    ''' after the album is a letter. For album "Heat", "Heat 2" is accepted, "Heat--Main" is skipped
    ''' and "Heatwave" is rejected.
    ''' </summary>
    Private Shared Function FindMatchingFiles(track As MediaFile, singleTrackOnly As Boolean) As List(Of LocatedItem)
        Dim matches As New List(Of LocatedItem)
        Dim album As String
        Try
            album = track.GetTagValue(TagCode.Album)
            Dim baseName = TempFiles.SanitizeFileName(album & "--" & track.GetTagValue(TagCode.Title))
            Dim isGrouping = Not String.Equals(track.GetTagValue(TagCode.Artist), track.GetTagValue(TagCode.AlbumArtist), StringComparison.OrdinalIgnoreCase)
            Dim exactMatches = New List(Of LocatedItem)
            For Each artFile As FilePath2 In FileServices.FileServices.FileSearch.EnumerateFiles(TagSettings.ArtworkSettings.GetSoundtrackPictures(), TempFiles.SanitizeFileName(album) & "*.*", FileServices.SearchOption.TopDirectoryOnly, False)
                If TagReader.IsImageFile(artFile) Then
                    If singleTrackOnly Then
                        matches.Add(New LocatedItem(ArtworkSourceKind.Local, album, artFile))
                        Return matches
                    End If
                    Dim version = artFile.GetNameWithoutExtension()
                    If isGrouping AndAlso version.StartsWith(baseName, StringComparison.OrdinalIgnoreCase) Then
                        exactMatches.Add(New LocatedItem(ArtworkSourceKind.Local, album, artFile))
                    Else
                        If version.Length >= album.Length + 2 AndAlso String.CompareOrdinal(version.Substring(album.Length, 2), "--") = 0 Then Continue For
                        Dim J As Integer = album.Length
                        While J < version.Length AndAlso Not Char.IsLetter(version(J))
                            J += 1
                        End While
                        If J >= version.Length Then matches.Add(New LocatedItem(ArtworkSourceKind.Local, album, artFile))
                    End If
                End If
            Next
            If exactMatches.Count > 0 Then
                matches = exactMatches
            End If
        Catch
        End Try
        Return matches
    End Function
    ''' <summary>
    ''' The file name is the sanitized album text plus ".jpg", which is the prefix FindMatchingFiles
    ''' enumerates.
    ''' </summary>
    Public Shared Sub SaveArtwork(matchAlbum As String, data As ByteBuffer)
        ImageLoader.SaveToFile(ImageLoader.Reencode(data, ImageFormat.Jpeg, Size.Empty), TempFiles.ResolveFile(TagSettings.ArtworkSettings.GetSoundtrackPictures(), TempFiles.SanitizeFileName(matchAlbum) & ".jpg"))
    End Sub

    ''' <summary>
    ''' Secondary text equal to "null" counts as absent. A usable id fills a two-slot array: slot 0
    ''' when it starts with "tt", slot 1 otherwise, leaving the other slot Nothing. Non-empty
    ''' tertiary text replaces the name used for the search and for labelling each result.
    ''' </summary>
    Public Shared Function GetFilesForKey(albumGrouping As String) As List(Of LocatedItem)
        Dim id() As String = Nothing
        Dim matchInfo As StringTriplet = Nothing
        If _SavedSountrackMappings.TryGetValue(albumGrouping, matchInfo) Then
            Dim imbdId As String = If(matchInfo.SecondaryText = "null", Nothing, matchInfo.SecondaryText)
            If Not String.IsNullOrEmpty(imbdId) Then
                id = New String(1) {}
                If Not imbdId.StartsWith("tt", StringComparison.Ordinal) Then
                    id(1) = imbdId
                Else
                    id(0) = imbdId
                End If
            End If
            If Not String.IsNullOrEmpty(matchInfo.TertiaryText) Then albumGrouping = matchInfo.TertiaryText
        End If
        Dim results As New List(Of LocatedItem)
        For Each artFile As FilePath2 In ArtSearchService.Instance.FindSoundtrackArtwork(albumGrouping, id)
            results.Add(New LocatedItem(ArtworkSourceKind.Local, albumGrouping, artFile))
        Next
        Return results
    End Function
End Class
