''' <summary>
''' Holds an ordered list of artwork links for one media file as a value type, with list-style edits
''' (add, insert, move, replace, remove) that resize its backing array in place. The shared loaders
''' turn a link into image bytes by trying, in order, a linked file path, the folder thumbnail and
''' the pictures embedded in the audio file. The nth embedded-mode link maps to the nth embedded
''' picture. Off the UI thread the loaders wait once for the player-ready event before touching the
''' track library or device records. Plain copies of the structure hold the same array reference;
''' Clone gives an independent array.
''' </summary>
Friend Structure ArtworkCollection
    Implements IEnumerable(Of ArtworkLink)
    ''' <summary>
    ''' Nothing stands for an empty collection, which is also the state of a default value; Clear
    ''' and removing the last link return to it, and Add, Insert and ReplaceFirst build a
    ''' one-element array from it.
    ''' </summary>
    Private Links() As ArtworkLink

    ''' <summary>
    ''' Shared by every instance and thread: once any call has passed through WaitForPlayerReady,
    ''' later calls skip the wait.
    ''' </summary>
    Private Shared PlayerReadyChecked As Boolean

    ''' <summary>
    ''' Allocates Capacity default links (upper bound Capacity - 1) for Clone to fill element by
    ''' element.
    ''' </summary>
    Private Sub New(ByVal Capacity As Integer)
        Me.Links = New ArtworkLink(Capacity - 1) {}
    End Sub
    ''' <summary>
    ''' The single link uses PossibleEmbeddedInFile, which both loaders treat like an embedded link
    ''' when looking for pictures inside the file.
    ''' </summary>
    Public Sub New(ByVal Path As FilePath2)
        Dim NewLink As ArtworkLink
        NewLink.EmbedMode = ArtworkSource2.PossibleEmbeddedInFile
        NewLink.SetPath(Path)
        Links = New ArtworkLink() {NewLink}
    End Sub

    ''' <summary>
    ''' Returns False only when there is exactly one link and it is still in PossibleEmbeddedInFile
    ''' mode, the state the path constructor creates; every other shape returns True.
    ''' </summary>
    Public Function HasContent() As Boolean
        If Links Is Nothing Then Return True
        If (Links.Length = 1) Then Return Not (Links(0).EmbedMode = ArtworkSource2.PossibleEmbeddedInFile)
        Return True
    End Function
    Public Function Clone() As ArtworkCollection
        ' A new array is built rather than assigned, because assigning the field would share the
        ' array and later in-place edits such as Replace or Move would show in both copies.
        If Links Is Nothing Then Return New ArtworkCollection
        Dim ret As ArtworkCollection = New ArtworkCollection(Links.Length)
        For i As Integer = 0 To Links.Length - 1 Step 1
            ret.Links(i) = Links(i)
        Next i
        Return ret
    End Function
    Public Function Count() As Integer
        If Links Is Nothing = False Then Return Links.Length
        Return 0
    End Function
    Default Public ReadOnly Property Link(ByVal Index As Integer) As ArtworkLink
        Get
            ' On an empty collection any index returns the default link; otherwise an out-of-range
            ' index throws from the array access.
            If Links Is Nothing = False Then Return Links(Index)
            Return Nothing
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of ArtworkLink) Implements IEnumerable(Of ArtworkLink).GetEnumerator
        If Links Is Nothing = False Then
            Return (CType(Links, IEnumerable(Of ArtworkLink))).GetEnumerator()
        Else
            ' An empty array's enumerator lets For Each run zero times over a cleared collection
            ' instead of failing on Nothing.
            Dim s As ArtworkLink() = {}
            Return (CType(s, IEnumerable(Of ArtworkLink))).GetEnumerator()
        End If
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
    Public Sub Clear()
        Links = Nothing
    End Sub
    Public Sub Add(ByVal LinkToAdd As ArtworkLink)
        If Links Is Nothing Then
            Links = New ArtworkLink() {LinkToAdd}
        Else
            ' Each add resizes the array by one, so adding n links reallocates n times.
            Array.Resize(Links, Links.Length + 1)
            Links(Links.Length - 1) = LinkToAdd
        End If
    End Sub
    Public Sub Insert(ByVal Index As Integer, ByVal LinkToInsert As ArtworkLink)
        If Links Is Nothing Then
            Links = New ArtworkLink() {LinkToInsert}
        Else
            Array.Resize(Links, Links.Length + 1)
            ' Index may equal the old length to append. Example: three links, Index 1: after the
            ' resize to four, items 1 and 2 move to 2 and 3, and the new link fills slot 1.
            Array.Copy(Links, Index, Links, Index + 1, Links.Length - Index - 1)
            Links(Index) = LinkToInsert
        End If
    End Sub
    Public Sub ReplaceFirst(ByVal NewLink As ArtworkLink)
        ' Overwrites slot 0 without changing the count, or creates the collection when empty.
        If Links Is Nothing = False Then
            Links(0) = NewLink
        Else
            Links = New ArtworkLink() {NewLink}
        End If
    End Sub
    Public Sub Replace(ByVal Index As Integer, ByVal NewLink As ArtworkLink)
        ' Needs a non-empty collection and an in-range Index; nothing grows here.
        Links(Index) = NewLink
    End Sub
    ''' <summary>
    ''' Items shift up when TargetLinkIndex is below SourceLinkIndex and down when above. Example: source 3, target
    ''' 1: items 1 and 2 move to 2 and 3, and old item 3 lands at 1.
    ''' </summary>
    Public Sub Move(ByVal SourceLinkIndex As Integer, ByVal TargetLinkIndex As Integer)
        Dim tmp As ArtworkLink = Links(SourceLinkIndex)
        Dim srcIndex As Integer = SourceLinkIndex
        Dim i As Integer = srcIndex
        ' Only one of the two loops runs, depending on direction. Example: source 1, target 3: the
        ' second loop moves items 2 and 3 down to 1 and 2, and old item 1 lands at 3.
        While i >= TargetLinkIndex + 1
            Links(i) = Links(i - 1)
            i += -1
        End While
        While i < TargetLinkIndex
            Links(i) = Links(i + 1)
            i += 1
        End While
        Links(TargetLinkIndex) = tmp
    End Sub
    Public Sub RemoveAt(ByVal Index As Integer)
        ' A one-link collection becomes Nothing whatever Index is. Otherwise, with four links and
        ' Index 1, items 2 and 3 shift to 1 and 2 and the length drops to 3.
        If Links.Length = 1 Then
            Links = Nothing
            Exit Sub
        End If
        If Index < Links.Length - 1 Then Array.Copy(Links, Index + 1, Links, Index, Links.Length - Index - 1)
        Array.Resize(Links, Links.Length - 1)
    End Sub
    Public Shared Function TryGetImage(ByVal SourceFile As MediaFile, ByVal SourceLinkIndex As Integer, ByRef Image As FileServices.ImageCodec) As Boolean
        Dim Data As ByteBuffer = Nothing
        ' Returns False and leaves Image untouched when no bytes load; the decode call is not
        ' wrapped, so its exceptions reach the caller.
        If Not TryLoadArtwork(SourceFile, SourceLinkIndex, Data) Then
            Return False
        Else
            Image = FileServices.ImageCodec.Decode(Data, False)
            Return True
        End If
    End Function
    ''' <summary>
    ''' SourceLinkIndex -1 asks for an automatic choice. Each source is tried inside its own Try, so
    ''' a failure or empty result moves on to the next; False comes back only when all fail or the
    ''' index is past the end.
    ''' </summary>
    Public Shared Function TryLoadArtwork(ByVal SourceFile As MediaFile, ByVal SourceLinkIndex As Integer, ByRef Data As ByteBuffer) As Boolean
        If SourceFile.Artwork.Count() = 0 Then TrackLibrary.ResolveAsxOrigin(SourceFile)
        ' Links is captured after ResolveAsxOrigin may have run, so the lookup sees the artwork as
        ' it stands afterwards.
        Dim Links() As ArtworkLink = SourceFile.Artwork.Links
        If SourceLinkIndex = -1 Then
            ' The default is the first link. With PreferFolder on, the first link whose
            ' HasEmbedding is true wins, and 0 stays if none qualifies.
            SourceLinkIndex = 0
            If (Links IsNot Nothing) AndAlso TagSettings.ArtworkSettings.PreferFolder Then
                For i As Integer = 0 To Links.Length - 1 Step 1
                    If Links(i).HasEmbedding() Then
                        SourceLinkIndex = i
                        Exit For
                    End If
                Next i
            End If
        End If
        If (Links IsNot Nothing) AndAlso SourceLinkIndex < Links.Length Then
            Dim Link As ArtworkLink = Links(SourceLinkIndex)
            If (Link.EmbedMode And ArtworkSource2.LinkToSource) = ArtworkSource2.LinkToSource OrElse (Link.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
                If Not Link.GetPath().IsEmpty() Then
                    Try
                        Dim Path As FilePath2 = Link.GetPath()
                        ' Rooted paths are read straight from disk; relative ones go through
                        ' DeviceRegistry after the one-time wait for the player.
                        If Path.IsRooted() Then
                            Data = ImageLoader.ReadFile(Path)
                            If Data.HasData() Then Return True
                        Else
                            WaitForPlayerReady()
                            Data = DeviceRegistry.GetRecord(Path)
                            If Data.HasData() Then Return True
                        End If
                    Catch
                    End Try
                End If
            End If
            If (Link.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
                Try
                    Data = ImageLoader.ReadFile(TempFiles.GetFolderImage(SourceFile))
                    If Data.HasData() Then Return True
                Catch
                End Try
            End If
            ' A bare PossibleEmbeddedInFile link counts as embedded even without the EmbedInFile
            ' flag.
            If (Link.EmbedMode And ArtworkSource2.EmbedInFile) = ArtworkSource2.EmbedInFile OrElse (Link.EmbedMode = ArtworkSource2.PossibleEmbeddedInFile) Then
                Try
                    ' Counts the embedded links before the chosen one to find its position among
                    ' the file's pictures. Example: links [linked, embedded, embedded] with
                    ' SourceLinkIndex 2 give EmbeddedCoverIndex 1, the second picture.
                    Dim EmbeddedCoverIndex As Integer = 0
                    For i As Integer = 0 To SourceLinkIndex - 1 Step 1
                        If Links(i).IsEmbeddedInFile() Then EmbeddedCoverIndex += 1
                    Next i
                    WaitForPlayerReady()
                    Dim d As List(Of PictureInfo) = TrackLibrary.GetTrackPictures(SourceFile.Path)
                    If EmbeddedCoverIndex < d.Count AndAlso d(EmbeddedCoverIndex) IsNot Nothing Then
                        Data = d(EmbeddedCoverIndex).Data
                        Return True
                    End If
                Catch
                End Try
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns TrackLibrary's pending pictures when there are any. Otherwise it builds one
    ''' PictureInfo per link in link order, filled from the linked path or the folder thumbnail,
    ''' then lays the file's embedded pictures into the embedded-mode slots.
    ''' </summary>
    Public Shared Function LoadArtworkList(ByVal SourceFile As MediaFile) As List(Of PictureInfo)
        WaitForPlayerReady()
        Dim CachedImages As List(Of PictureInfo) = Nothing
        If TrackLibrary.TryGetPendingPictures(SourceFile, CachedImages) Then
            Return CachedImages
        Else
            CachedImages = New List(Of PictureInfo)
            Dim AllItems() As ArtworkLink = SourceFile.Artwork.Links
            If AllItems Is Nothing OrElse AllItems.Length = 0 Then
                Return CachedImages
            Else
                ' Becomes True when any embedded or possibly embedded link got no bytes from a
                ' path or folder; only then are the file's pictures read.
                Dim Valid As Boolean = False
                For Each Link As ArtworkLink In AllItems
                    Dim Cover As PictureInfo = New PictureInfo(Link, Nothing)
                    If (Link.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy OrElse (Link.EmbedMode And ArtworkSource2.LinkToSource) = ArtworkSource2.LinkToSource Then
                        If Not Link.GetPath().IsEmpty() Then
                            Try
                                Cover.Data = DeviceRegistry.GetRecord(Link.GetPath())
                            Catch
                            End Try
                        End If
                    End If
                    ' The folder thumbnail is used only when the linked path produced nothing.
                    If Cover.Data.Length = 0 AndAlso (Link.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
                        Try
                            Cover.Data = DeviceRegistry.GetRecord(TempFiles.GetFolderImage(SourceFile))
                        Catch
                        End Try
                    End If
                    If Cover.Data.Length = 0 Then
                        If Link.IsEmbeddedInFile() OrElse Link.EmbedMode = ArtworkSource2.PossibleEmbeddedInFile Then
                            Valid = True
                        End If
                    End If
                    CachedImages.Add(Cover)
                Next Link
                If Valid Then
                    Try
                        Dim bucket As FilePath2 = SourceFile.Path
                        ' Asx entries read pictures from the file named by their Origin tag rather
                        ' than from their own path.
                        If TagReader.GetFormat(SourceFile) = AudioFormat.Asx Then bucket = CType(SourceFile.GetTagValue(MusicBee.Media.TagCode.Origin), FilePath2)
                        Dim CoverIndex As Integer = 0
                        For Each EmbeddedCover As PictureInfo In TrackLibrary.GetTrackPictures(bucket)
                            ' Skips slots that are neither embedded nor possibly embedded.
                            ' Example: slots [linked, embedded, embedded] and three file pictures:
                            ' the first fills slot 1, the second slot 2, and the third is
                            ' appended.
                            While CoverIndex < CachedImages.Count AndAlso (Not CachedImages(CoverIndex).Descriptor.IsEmbeddedInFile() AndAlso CachedImages(CoverIndex).Descriptor.EmbedMode <> ArtworkSource2.PossibleEmbeddedInFile)
                                CoverIndex += 1
                            End While
                            If CoverIndex >= CachedImages.Count Then
                                CachedImages.Add(EmbeddedCover)
                            Else
                                CachedImages(CoverIndex).Data = EmbeddedCover.Data
                                ' Holder and FileName from the file picture replace the link's
                                ' values only when set (non-zero, non-Nothing).
                                If EmbeddedCover.Descriptor.Holder <> 0 Then CachedImages(CoverIndex).Descriptor.Holder = EmbeddedCover.Descriptor.Holder
                                If EmbeddedCover.Descriptor.FileName IsNot Nothing Then CachedImages(CoverIndex).Descriptor.FileName = EmbeddedCover.Descriptor.FileName
                            End If
                            CoverIndex += 1
                        Next
                    Catch
                    End Try
                End If
                Return CachedImages
            End If
        End If
    End Function
    Public Sub SetSourcePath(ByVal LinkIndex As Integer, ByVal fp As FilePath2)
        ' Needs a non-empty collection and an in-range index. The element is changed in place in
        ' the array, so copies of the structure that share the array see the new path.
        Links(LinkIndex).SetPath(fp)
    End Sub
    Private Shared Sub WaitForPlayerReady()
        ' Only non-UI threads block, and only on the first call overall; because the flag is set
        ' before waiting, a first call from the UI thread marks the check done without any wait.
        If Not PlayerReadyChecked Then
            PlayerReadyChecked = True
            If System.Threading.Thread.CurrentThread.ManagedThreadId <> Program.UiThreadId Then Program.PlayerReadyEvent.WaitOne()
        End If
    End Sub
End Structure
