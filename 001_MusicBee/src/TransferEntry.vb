' Builds the rows of a device sync list and estimates each file's size on the device. BuildEntries
' turns each request's target into a display path relative to the matching device folder. It
' scales the file size by the ratio between the target and source compression factors in the
' shared table, and labels the row as copy, update or delete. Two ByRef totals build up along the
' way: totalSize for data written, and netSize, which adds new copies and subtracts deletions.
' Each TransferEntry is a read-only record of one row.
Imports MusicBee.Media

Friend NotInheritable Class TransferEntry
    Public ReadOnly Title As String
    Public ReadOnly Path As String
    Public ReadOnly Action As String
    Public ReadOnly SizeText As String
    Public ReadOnly SizeBytes As Long
    ''' <summary>
    ''' These are size factors relative to Wave and AIFF at 1.0. Lossy formats use 1/7, Spx uses
    ''' 1/11, and lossless formats use 0.56 to 0.58.
    ''' </summary>
    Private Shared ReadOnly compressionRatios As Dictionary(Of AudioFormat, Double)

    Shared Sub New()
        compressionRatios = New Dictionary(Of AudioFormat, Double)
        compressionRatios.Add(AudioFormat.Mp3, 0.14285714285714285)
        compressionRatios.Add(AudioFormat.Aac, 0.14285714285714285)
        compressionRatios.Add(AudioFormat.Wma, 0.14285714285714285)
        compressionRatios.Add(AudioFormat.Mpc, 0.14285714285714285)
        compressionRatios.Add(AudioFormat.Ogg, 0.14285714285714285)
        compressionRatios.Add(AudioFormat.Opus, 0.14285714285714285)
        compressionRatios.Add(AudioFormat.Spx, 0.09090909090909091)
        compressionRatios.Add(AudioFormat.Asx, 0.14285714285714285)
        compressionRatios.Add(AudioFormat.Flac, 0.57)
        compressionRatios.Add(AudioFormat.Alac, 0.58)
        compressionRatios.Add(AudioFormat.Tak, 0.56)
        compressionRatios.Add(AudioFormat.WavPack, 0.57)
        compressionRatios.Add(AudioFormat.Aiff, 1.0)
        compressionRatios.Add(AudioFormat.Wave, 1.0)
    End Sub

    Public Sub New(entryTitle As String, entryPath As String, entryAction As String, entrySizeText As String, entrySizeBytes As Long)
        Title = entryTitle
        Path = entryPath
        Action = entryAction
        SizeText = entrySizeText
        SizeBytes = entrySizeBytes
    End Sub

    ''' <summary>
    ''' If requests is Nothing, this returns an empty list and leaves totalSize and netSize
    ''' unchanged. Otherwise device must be set, and both totals are reset to zero.
    ''' </summary>
    Public Shared Function BuildEntries(device As SyncDevice, requests As List(Of FileTagRequest), preset As EncodingPreset, ByRef totalSize As Long, ByRef netSize As Long) As List(Of TransferEntry)
        Dim entries As New List(Of TransferEntry)
        If requests IsNot Nothing Then
            Dim musicFolder As FolderPath = device.GetMusicFolder()
            Dim audiobookFolder As FolderPath = device.GetAudiobookFolder()
            Dim videoFolder As FolderPath = device.GetVideoFolder()
            Dim podcastFolder As FolderPath = device.GetPodcastFolder()
            totalSize = 0
            netSize = 0
            For Each request As FileTagRequest In requests
                ' A request whose location is 0 has no action and gets no row.
                If request._location <> 0 Then
                    Dim target As FilePath2 = request._targetPath
                    Dim displayPath As String
                    ' When abll is set, the full target is shown. A target ending in a backslash
                    ' has no file name yet, so a placeholder message is shown instead.
                    If device._syncOptions.abll Then
                        If Not CStr(target).EndsWith("\") Then
                            displayPath = CStr(target)
                        Else
                            displayPath = Localiser.GetText("Dev.msg.Ftbawctd", "Filename will be assigned when copied to the device")
                        End If
                    ElseIf audiobookFolder.IsUnderPathString(target) Then
                        displayPath = CStr(target.GetRelativeTo(audiobookFolder))
                    ElseIf videoFolder.IsUnderPathString(target) Then
                        displayPath = CStr(target.GetRelativeTo(videoFolder))
                    ElseIf podcastFolder.IsUnderPathString(target) Then
                        displayPath = CStr(target.GetRelativeTo(podcastFolder))
                    Else
                        displayPath = CStr(target.GetRelativeTo(musicFolder))
                    End If
                    Dim mediaFile As MediaFile = request._original
                    Dim actionText As String = request._location.ToString()
                    Dim size As Long = mediaFile.GetScaledFileSize()
                    Dim sourceRatio As Double
                    ' An unknown source format uses 1.0.
                    If Not compressionRatios.TryGetValue(TagReader.ggf(request._sourcePath), sourceRatio) Then
                        sourceRatio = 1.0
                    End If
                    Dim targetFormat As AudioFormat = device.GetTargetFormat(mediaFile)
                    Dim targetRatio As Double
                    ' When the device keeps the original format, the source format is looked up
                    ' again, so both ratios match and the size is unchanged.
                    If Not compressionRatios.TryGetValue(If(targetFormat <> AudioFormat.Unknown, targetFormat, TagReader.ggf(request._sourcePath)), targetRatio) Then
                        targetRatio = 1.0
                    ElseIf targetFormat <> AudioFormat.Unknown AndAlso targetRatio = 0.14285714285714285 Then
                        Select Case preset
                            Case EncodingPreset.SmallSize
                                targetRatio = 0.09090909090909091
                            Case EncodingPreset.Portable
                                targetRatio = 0.1111111111111111
                        End Select
                    End If
                    ' For example, a FLAC file of 57,000,000 converted with Portable gives
                    ' 57,000,000 / 0.57 × 1/9, which is about 11,111,111.
                    size = CLng(size / sourceRatio * targetRatio)
                    Dim sizeDisplay As String = TextUtilities.FormatFileSize(size)
                    ' Flags are tested in the order Copy, Update, Delete. If none match, the
                    ' action text stays as the location's ToString.
                    If (request._location And FileLocation.Copy) = FileLocation.Copy Then
                        actionText = Localiser.GetText("Main.menu.Copy", "Copy")
                        ' Playlists and files whose source kind is Unknown get a plain "Copy" with
                        ' no format suffix.
                        If mediaFile.Category <> MediaKind.Playlist AndAlso request._sourceKind <> AudioFormat.Unknown Then
                            Dim extension As String = request._sourcePath.GetExtension().Substring(1)
                            If mediaFile.IsCueBacked() Then
                                ' For cue-backed files, everything from the first '#' onward is
                                ' cut, so only the extension itself shows.
                                Dim hashIndex As Integer = extension.IndexOf("#"c)
                                If hashIndex <> -1 Then
                                    extension = extension.Substring(0, hashIndex)
                                End If
                            End If
                            actionText = actionText & " " & extension.ToUpper() & " > " & TagReader.ggh(request._sourceKind).Substring(1).ToUpper()
                        End If
                        ' A copy that is also an update replaces an existing file, so it counts
                        ' toward totalSize but not netSize.
                        If (request._location And FileLocation.Update) = 0 Then
                            netSize = netSize + size
                        End If
                        totalSize = totalSize + size
                    ElseIf (request._location And FileLocation.Update) = FileLocation.Update Then
                        actionText = Localiser.UpdateButtonText
                        totalSize = totalSize + size
                    ElseIf (request._location And FileLocation.Delete) = FileLocation.Delete Then
                        actionText = Localiser.GetText("Main.menu.Delete", "Delete")
                        netSize = netSize - size
                    End If
                    ' The row keeps the estimated size both as formatted text and as a byte count.
                    entries.Add(New TransferEntry(mediaFile.GetTagValue(TagCode.ArtistAndTitle), displayPath, actionText, sizeDisplay, size))
                End If
            Next
        End If
        Return entries
    End Function
End Class
