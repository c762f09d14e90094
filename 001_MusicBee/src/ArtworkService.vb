' Manages artwork for tracks. It applies a picture to a batch of tracks and queues the tag writes,
' and it saves or exports pictures as files, converting their encoding to match the file
' extension. It decides how new artwork is stored: embedded in the file, as a folder thumb, as a
' linked organised copy, or as a link to the source file, and it can show ArtworkWindow so the
' user can change that choice. It also confirms and removes artwork, optionally deleting the
' picture files, and shows the provider and icon pickers. Two structures are kept in step
' throughout: the track's Artwork descriptors (ArtworkLink) and the PictureInfo list from
' GetArtworkList, with file changes batched as TagChangeRecord lists into
' TrackLibrary.QueueTagWrites.
Imports System.Drawing.Imaging
Imports System.IO
Imports MusicBee.Media

Friend NotInheritable Class ArtworkService

    ''' <summary>
    ''' Places art at currentArtInd on every track returned by DragDropUtil.alnm, updating both the
    ''' picture list and the descriptors, then queues all records in one batch. If tracks or art is
    ''' Nothing, nothing changes.
    ''' </summary>
    Public Shared Sub ApplyArtworkToTracks(ByVal tracks As List(Of MediaFile), ByVal art As PictureInfo, ByVal currentArtInd As Integer)
        If tracks Is Nothing OrElse art Is Nothing Then
            Return
        End If
        Dim tracksToProcess As List(Of MediaFile) = DragDropUtil.alnm(tracks)
        Dim n As Integer
        Dim allArtToUpdate As List(Of TagChangeRecord)
        Dim n2 As Integer
        Dim i As Integer
        Dim t As MediaFile
        Dim tArt As List(Of PictureInfo)
        Dim hasFileLinkedArt As Boolean
        Dim n3 As Integer
        Dim j As Integer
        ' One TrackSelection is shared by every record in this batch, labelled from the field
        ' label for tag code 40 with "Artwork" as the fallback.
        Dim action As New TrackSelection(Localiser.GetFieldLabel(CType(40, TagCode), "Artwork"))
        Dim artJustAddedToCheapCache As Boolean
        n = tracksToProcess.Count
        allArtToUpdate = New List(Of TagChangeRecord)(n)
        n2 = n - 1
        For i = 0 To n2
            t = tracksToProcess(i)
            tArt = t.GetArtworkList()
            hasFileLinkedArt = False
            n3 = tArt.Count - 1
            ' Stops at the first picture already embedded in the file; one is enough to set the
            ' flag.
            For j = 0 To n3
                If tArt(j).Descriptor.IsEmbeddedInFile() Then
                    hasFileLinkedArt = True
                    Exit For
                End If
            Next
            Dim fileChange As New TagChangeRecord(t, tArt, action)
            ' An index at or past the end appends rather than padding. With 2 pictures and
            ' currentArtInd 5, the art lands at index 2; otherwise the picture at that index is
            ' replaced.
            If currentArtInd >= tArt.Count Then
                tArt.Add(art)
            Else
                tArt(currentArtInd) = art
            End If
            ' True when either the new picture or any existing one is embedded in the file, except
            ' for radio tracks.
            artJustAddedToCheapCache = (art.Descriptor.IsEmbeddedInFile() OrElse hasFileLinkedArt) AndAlso Not t.IsRadio()
            ' The descriptor update mirrors the list update: index 0 goes through alyb, an index
            ' at or beyond alxw() through alxz, and any other index through alyc.
            If currentArtInd = 0 Then
                t.Artwork.alyb(art.Descriptor)
            Else
                If currentArtInd >= t.Artwork.alxw() Then
                    t.Artwork.alxz(art.Descriptor)
                Else
                    t.Artwork.alyc(currentArtInd, art.Descriptor)
                End If
            End If
            ' Records for non-radio tracks with file-embedded art are queued with _wasApplied
            ' False; the rest are queued as True.
            fileChange._wasApplied = Not artJustAddedToCheapCache
            allArtToUpdate.Add(fileChange)
            ' Slot 0 additionally resets the track's artwork through ArtworkService2 after its
            ' descriptor has been replaced.
            If currentArtInd = 0 Then
                ArtworkService2.ResetTrackArtwork(t)
            End If
        Next i
        TrackLibrary.QueueTagWrites(allArtToUpdate)
    End Sub

    ''' <summary>
    ''' Makes sure the artist pictures folder passes yqw, creating it through yqy if not. It then
    ''' offers a save dialog pre-filled with the sanitised primary artist key plus ".jpg" in that
    ''' folder. It returns the chosen path, or FilePath2.Empty if the dialog is not confirmed with
    ''' OK.
    ''' </summary>
    Public Shared Function SaveArtworkAs(ByVal title As String, ByVal bm As Bitmap) As FilePath2
        If Not FileServices.FileServices.FileSearch.yqw(TagSettings.ArtworkSettings.GetArtistPictures()) Then
            FileServices.FileServices.FileSearch.yqy(TagSettings.ArtworkSettings.GetArtistPictures(), False)
        End If
        Dim file As String = TempFiles.SanitizeFileName(PlaybackService.ajhh().GetPrimaryArtistKey())
        Using form As New SaveFileDialog
            form.Title = title
            form.OverwritePrompt = True
            form.InitialDirectory = CStr(TagSettings.ArtworkSettings.GetArtistPictures())
            form.DefaultExt = ".jpg"
            form.Filter = String.Concat("Picture Files (", "*.jpg,*.jpeg", ")|", "*.jpg;*.jpeg")
            form.FilterIndex = 0
            form.FileName = CStr(TempFiles.ResolveFile(TagSettings.ArtworkSettings.GetArtistPictures(), file & ".jpg"))
            If form.ShowDialog(Program.GetActiveForm()) = DialogResult.OK Then
                ' FileMode.Create truncates an existing file; the dialog has already asked about
                ' overwriting because OverwritePrompt is on.
                Using fs As FileStream = FileServices.FileServices.FileService.yqk(CType(form.FileName, FilePath2), FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
                    ' The bitmap is always encoded as JPEG, matching the only file types the
                    ' filter offers.
                    bm.Save(fs, ImageFormat.Jpeg)
                End Using
                Return CType(form.FileName, FilePath2)
            End If
        End Using
        Return FilePath2.Empty
    End Function

    ''' <summary>
    ''' Computes the target path and converts ar.Data in place so its encoding matches that path's
    ''' extension. This changes the caller's PictureInfo. Extensions other than the JPEG family and
    ''' ".png" leave the data untouched. No file is written here.
    ''' </summary>
    Public Shared Function ExportArtworkFile(ByVal track As MediaFile, ByVal ar As PictureInfo, ByVal pattern As PathPattern) As FilePath2
        Dim org As FilePath2 = BuildArtworkPath(track, ar, pattern)
        Select Case org.GetExtension().ToLower()
            Case ".jpg", ".jpeg", ".jpe", ".jfif", ".jif"
                'Image is a Jpeg
                If ar.GetFormat() <> ArtworkFormat.Jpeg Then
                    ar.Data = ImageLoader.ezu(ar.Data, ImageFormat.Jpeg, Nothing)
                End If
            Case ".png"
                If ar.GetFormat() <> ArtworkFormat.Png Then
                    ar.Data = ImageLoader.ezu(ar.Data, ImageFormat.Png, Nothing)
                End If
        End Select
        Return org
    End Function

    Private Shared Function BuildArtworkPath(ByVal t As MediaFile, ByVal ar As PictureInfo, ByVal pattern As PathPattern) As FilePath2
        Return BuildArtworkPath(t, ar.Descriptor, pattern, ar.GetExtension())
    End Function

    ''' <summary>
    ''' If the pattern's last node ends in ".*", the wildcard is replaced by an extension. That is
    ''' the linked file's own extension when ar has a path, otherwise actualExtension. For example,
    ''' "cover.*" with a linked "a.png" becomes "cover.png".
    ''' </summary>
    Public Shared Function BuildArtworkPath(ByVal t As MediaFile, ByVal ar As ArtworkLink, ByVal pattern As PathPattern, ByVal actualExtension As String) As FilePath2
        Dim fis As TagValue() = pattern.Nodes
        If fis.Length > 0 Then
            Dim fi As TagValue = fis(fis.Length - 1)
            If fi.Value.EndsWith(".*") Then
                If Not ar.GetPath().IsEmpty() Then
                    actualExtension = ar.GetPath().GetExtension()
                End If
                ' The pattern is cloned before editing so a shared pattern, such as the
                ' NamingRules setting, is never changed.
                pattern = pattern.Clone2()
                pattern.Nodes(fis.Length - 1).Value = fi.Value.Substring(0, fi.Value.Length - 2) & actualExtension
            End If
        End If
        ' The path is built relative to the track's own directory and then passed through
        ' DragDropUtil.aloy.
        Return DragDropUtil.aloy(pattern.BuildFilePath(t.Path.GetDirectory(), t, actualExtension, 0))
    End Function

    ''' <summary>
    ''' The target is the folder image path for the track, and the data is re-encoded to JPEG if
    ''' needed; the file itself is not written.
    ''' </summary>
    Public Shared Function ExtractArtworkFile(ByVal baseFile As MediaFile, ByVal a As PictureInfo) As FilePath2
        Dim fi As FilePath2 = TempFiles.GetFolderImage(baseFile)
        If a.GetFormat() <> ArtworkFormat.Jpeg Then
            a.Data = ImageLoader.ezu(a.Data, ImageFormat.Jpeg, Nothing)
        End If
        Return fi
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no query. If alxw() is 0 or insertAt is -1, a new front cover
    ''' is made from query.Source, insertAt is forced to -1, and a quiet pass assigns its link mode
    ''' first. Otherwise the new picture copies the descriptor at insertAt. The result is Nothing
    ''' only if the options dialog is cancelled.
    ''' </summary>
    Public Shared Function AddArtwork(ByVal ctrl As Control, ByVal track As MediaFile, ByVal query As QueryContext, ByVal promptForOptions As TriState, ByVal insertAt As Integer) As PictureInfo
        Dim newArt As PictureInfo
        If query IsNot Nothing Then
            If track.Artwork.alxw() = 0 OrElse insertAt = -1 Then
                newArt = New PictureInfo(PictureType.FrontCover, query.Source)
                insertAt = -1
                TryAddArtworkQuietly(track, newArt)
            Else
                newArt = New PictureInfo(track.Artwork(insertAt), query.Source)
            End If
            'returns the artwork unless the options dialog was displayed and cancelled
            If TryAddArtwork(ctrl, track, newArt, FilePath2.Empty, insertAt, promptForOptions, query) Then Return newArt
        End If
        Return Nothing
    End Function

    Public Shared Function TryAddArtwork(ByVal ctrl As Control, ByVal track As MediaFile, ByVal art As PictureInfo, ByVal existingLocalFile As FilePath2, ByVal query As QueryContext, ByVal insertAt As Integer) As Boolean
        ' When the track's alxw() is 0, insertAt is forced to -1, so the picture is treated as new
        ' whatever index the caller passed.
        Return TryAddArtwork(ctrl, track, art, existingLocalFile, If(track.Artwork.alxw() = 0, -1, insertAt), TriState.UseDefault, query)
    End Function

    Public Shared Function TryAddArtwork(ByVal ctrl As Control, ByVal track As MediaFile, ByVal art As PictureInfo, ByVal existingLocalFile As FilePath2, ByVal insertAt As Integer, ByVal query As QueryContext) As Boolean
        Return TryAddArtwork(ctrl, track, art, existingLocalFile, insertAt, TriState.UseDefault, query)
    End Function

    ''' <summary>
    ''' Runs with no control, TriState.False and index -1. Because prompting is off, the Nothing
    ''' control is never dereferenced.
    ''' </summary>
    Public Shared Function TryAddArtworkQuietly(ByVal track As MediaFile, ByVal art As PictureInfo) As Boolean
        Return TryAddArtwork(Nothing, track, art, FilePath2.Empty, -1, TriState.False, Nothing)
    End Function

    'sets the link location on the track artwork and, if configured, opens a dialog to let the user change it
    ' returns False if the user cancelled the dialog
    Private Shared Function TryAddArtwork(ByVal ctrl As Control, ByVal track As MediaFile, ByVal art As PictureInfo, ByVal existingLocalFile As FilePath2, ByVal insertAt As Integer, ByVal promptForOptions As TriState, ByVal query As QueryContext) As Boolean
        Dim suggestedLinkedFile As FilePath2
        Dim allowFolderThumb As Boolean
        Dim useExistingLinkedFileAsDefault As Boolean = False
        Dim i As Integer
        Dim hasTracksWithFileLinks As Boolean = False
        Dim recommendedLocation As PathPattern
        Dim existLinkedFile As ArtworkLink
        '
        '''''' part 1: setting the artwork linking location before the dialog is potentially shown
        For i = 0 To track.Artwork.alxw() - 1
            ' Every slot except insertAt is scanned. Any folder thumb elsewhere later blocks a new
            ' folder thumb, and any organised-copy link elsewhere makes the new picture default
            ' away from an organised copy.
            existLinkedFile = track.Artwork(i)
            If i <> insertAt Then
                If (existLinkedFile.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
                    hasTracksWithFileLinks = True
                End If
                If (existLinkedFile.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
                    useExistingLinkedFileAsDefault = True
                End If
            End If
        Next
        ' When no local file is supplied and the art already links to its source, that source path
        ' stands in as the existing local file.
        If existingLocalFile.IsEmpty() AndAlso (art.Descriptor.EmbedMode And ArtworkSource2.LinkToSource) = ArtworkSource2.LinkToSource Then existingLocalFile = art.Descriptor.GetPath()
        ' The global NamingRules pattern is used unless the track has a path and its file identity
        ' has afps set with a non-null afpp, in which case afpp.ablh is used.
        If track.Path.IsEmpty() OrElse Not track.GetFileIdentity().afps OrElse track.GetFileIdentity().afpp Is Nothing Then
            recommendedLocation = TagSettings.ArtworkSettings.NamingRules
        Else
            recommendedLocation = track.GetFileIdentity().afpp.ablh
        End If
        ' When afqa is set, afpj is used directly as the suggested file and the naming pattern is
        ' ignored.
        If track.GetFileIdentity().afqa Then
            suggestedLinkedFile = CType(track.GetFileIdentity().afpj, FilePath2)
        Else
            suggestedLinkedFile = BuildArtworkPath(track, art, recommendedLocation)
        End If
        ' A folder thumb is only offered for playable tracks that have no folder thumb in another
        ' slot.
        allowFolderThumb = track.IsPlayable() AndAlso Not hasTracksWithFileLinks
        ' A fresh storage mode is chosen when appending, or when the only descriptor has EmbedMode
        ' 0; otherwise the existing-link branch below applies.
        If insertAt = -1 OrElse (track.Artwork.alxw() = 1 AndAlso CByte(track.Artwork(0).EmbedMode) = 0) Then
            ' URL tracks always link to source. A radio stream without a local file gets a cached
            ' jpg, named from its sanitised stream name, under "Artwork\Radio"; the file is
            ' written only when ypv reports it absent.
            If track.Path.GetPathKind() = FileKind2.Url Then
                If existingLocalFile.IsEmpty() AndAlso track.IsRadio() Then
                    existingLocalFile = TempFiles.ResolveFile(AppState.hrf, "Artwork\Radio", TempFiles.SanitizeFileName(track.Path.GetNameWithoutExtension()) & ".jpg")
                    If Not FileServices.FileServices.FileService.ypv(existingLocalFile) Then
                        ImageLoader.ezv(art.Data, existingLocalFile)
                    End If
                End If
                art.Descriptor.EmbedMode = ArtworkSource2.LinkToSource
            ElseIf Not track.Path.IsEmpty() AndAlso track.GetFileIdentity().afps AndAlso track.GetFileIdentity().afpp IsNot Nothing Then
                ' The local file is dropped unless afpg is DeviceKind 3. Then afpp.ablf picks the
                ' mode, starting from None. FolderThumb stays None when not allowed, and an
                ' organised copy becomes LinkToSource with no suggested file when another slot
                ' already uses an organised copy.
                If track.GetFileIdentity().afpg <> CType(3, DeviceKind) Then
                    existingLocalFile = FilePath2.Empty
                End If
                art.Descriptor.EmbedMode = ArtworkSource2.None
                Select Case track.GetFileIdentity().afpp.ablf
                    Case ArtworkSource2.EmbedInFile
                        art.Descriptor.EmbedMode = ArtworkSource2.EmbedInFile
                        Exit Select
                    Case ArtworkSource2.FolderThumb
                        If Not allowFolderThumb Then Exit Select
                        art.Descriptor.EmbedMode = ArtworkSource2.FolderThumb
                        Exit Select
                    Case ArtworkSource2.LinkToOrganisedCopy
                        If useExistingLinkedFileAsDefault Then
                            suggestedLinkedFile = FilePath2.Empty
                            art.Descriptor.EmbedMode = ArtworkSource2.LinkToSource
                            Exit Select
                        End If
                        art.Descriptor.EmbedMode = ArtworkSource2.LinkToOrganisedCopy
                        Exit Select
                End Select
            Else
                ' Starts from the user's PictureLocations flags and strips those that cannot
                ' apply. Example: FolderThumb|LinkToSource with folder thumbs disallowed and no
                ' local file strips both, leaves 0, and falls back to EmbedInFile.
                Dim linkToLocation As ArtworkSource2 = TagSettings.ArtworkSettings.PictureLocations
                If Not existingLocalFile.IsEmpty() AndAlso existingLocalFile.GetRaw().EndsWith("\folder.jpg", StringComparison.OrdinalIgnoreCase) Then
                    'if existing file is already a folder thumb then prioritise folder thumb
                    existingLocalFile = FilePath2.Empty
                    linkToLocation = linkToLocation Or ArtworkSource2.FolderThumb
                End If
                If Not allowFolderThumb Then linkToLocation = linkToLocation And Not ArtworkSource2.FolderThumb
                If useExistingLinkedFileAsDefault Then
                    suggestedLinkedFile = FilePath2.Empty
                    linkToLocation = linkToLocation And Not ArtworkSource2.LinkToOrganisedCopy
                End If
                If existingLocalFile.IsEmpty() Then linkToLocation = linkToLocation And Not ArtworkSource2.LinkToSource
                If CByte(linkToLocation) = 0 Then
                    If existingLocalFile.IsEmpty() Then
                        linkToLocation = ArtworkSource2.EmbedInFile
                    Else
                        linkToLocation = ArtworkSource2.LinkToSource
                    End If
                End If
                art.Descriptor.EmbedMode = linkToLocation
            End If
        Else 'if linking to an existing link
            ' An existing organised-copy link keeps its own path as the suggestion instead of a
            ' newly built one.
            If (art.Descriptor.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
                suggestedLinkedFile = art.Descriptor.GetPath()
            ElseIf useExistingLinkedFileAsDefault Then
                suggestedLinkedFile = FilePath2.Empty
            End If
            'if the existing artwork is already a folder thumb, don't override it
            If Not allowFolderThumb AndAlso (art.Descriptor.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then allowFolderThumb = True
        End If
        '
        '''''' part 2: conditionally prompt the user for the artwork linking policy
        If existingLocalFile.IsEmpty() Then
            ' Linking to source is impossible without a local file, so the flag is cleared
            ' whichever branch set it.
            art.Descriptor.EmbedMode = art.Descriptor.EmbedMode And Not ArtworkSource2.LinkToSource
        End If
        ' The path follows a precedence: an organised copy beats a link to source, and any other
        ' mode has an empty path. When both flags are set, the suggested linked file wins.
        If (art.Descriptor.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy Then
            art.Descriptor.SetPath(suggestedLinkedFile)
        ElseIf (art.Descriptor.EmbedMode And ArtworkSource2.LinkToSource) = ArtworkSource2.LinkToSource Then
            art.Descriptor.SetPath(existingLocalFile)
        Else
            art.Descriptor.SetPath(FilePath2.Empty)
        End If
        ' Prompts when asked to, or by default when either the confirmation setting is on or
        ' alxw() is above 0. ctrl must be non-null on this path.
        If promptForOptions = TriState.True OrElse (promptForOptions = TriState.UseDefault AndAlso (Settings.Confirmations.PromptForPictureSaveOptions OrElse track.Artwork.alxw() > 0)) Then
            ' The dialog sits 80,120 from the control's origin, shifted right by a third of the
            ' width when the control is the main window.
            Dim p As New Point(ctrl.Left + 80, ctrl.Top + 120)
            If ctrl Is Program.MainWindow Then p.X = p.X + ctrl.Width \ 3
            Using dialog As New ArtworkWindow(p)
                Dim ownerForm As Form = ctrl.FindForm()
                If ownerForm IsNot Nothing Then
                    dialog.TopMost = ownerForm.TopMost
                End If
                dialog.ShowArtwork(query, existingLocalFile, track.GetTagValue(TagCode.Album), art, track, suggestedLinkedFile, track.Artwork.alxw() = 0 AndAlso Not track.GetFileIdentity().afps AndAlso promptForOptions = TriState.UseDefault, allowFolderThumb)
                ' Only Cancel rejects. Any other result accepts art as the dialog left it.
                If dialog.ShowDialog(ctrl) = DialogResult.Cancel Then Return False
            End Using
        End If
        '
        Return True
    End Function

    ''' <summary>
    ''' Decides whether the picture file should be deleted along with the link. For a folder thumb,
    ''' the user is asked Yes/No/Cancel (default No) when TrackLibrary.IsReferenced reports the
    ''' folder image as referenced; otherwise the answer is Yes. An organised copy with a path gets
    ''' Yes when afpg is not DeviceKind 2 and IsReferenced reports false. Everything else gets No.
    ''' </summary>
    Public Shared Function ConfirmDeleteArtwork(ByVal f As MediaFile, ByVal a As PictureInfo) As DialogResult
        If (a.Descriptor.EmbedMode And ArtworkSource2.FolderThumb) = ArtworkSource2.FolderThumb Then
            If TrackLibrary.IsReferenced(TempFiles.GetFolderImage(f), f.Path) Then
                Return MessageDialog.ShowConfirmation(MessageBoxIcon.Question, String.Format(Localiser.GetText("Main.msg.Arfyctits", "Also remove 'folder.jpg' from your computer?{0}Other tracks in the same folder still reference it, but if its not removed then MusicBee will still display the image when playing this track."), Environment.NewLine), MessageBoxButtons.YesNoCancel, DialogResult.No)
            End If
            Return DialogResult.Yes
        ElseIf ((a.Descriptor.EmbedMode And ArtworkSource2.LinkToOrganisedCopy) = ArtworkSource2.LinkToOrganisedCopy) AndAlso Not a.Descriptor.GetPath().IsEmpty() Then
            If f.GetFileIdentity().afpg <> CType(2, DeviceKind) AndAlso Not TrackLibrary.IsReferenced(a.Descriptor.GetPath(), f.Path) Then
                Return DialogResult.Yes
            End If
        End If
        Return DialogResult.No
    End Function

    ''' <summary>
    ''' The first track's descriptor at artIndex decides which prompt is shown, so the list must
    ''' hold at least one track. An index of -1, or one beyond the first track's alxw(), does
    ''' nothing.
    ''' </summary>
    Public Shared Sub RemoveArtwork(ByVal tracksToProcess As IList(Of MediaFile), ByVal artIndex As Integer)
        If artIndex <> -1 AndAlso artIndex < tracksToProcess(0).Artwork.alxw() Then
            Dim firstFileAtIndex As ArtworkLink = tracksToProcess(0).Artwork(artIndex)
            Dim action As ExportResult
            ' Descriptors with an embedding get a two-choice dialog whose result is cast to
            ' ExportResult. Otherwise Yes maps to Computer and No maps to Cancel.
            If firstFileAtIndex.HasEmbedding() Then
                Dim message As String = String.Format(Localiser.GetText("TM.msg.CRemtcpic2", "CONFIRMATION: Remove {0}?"), firstFileAtIndex.GetPath().GetFileName())
                Dim choices As New List(Of String)
                choices.Add(Localiser.GetText("TM.msg.Remlino", "Remove the link but keep the picture file"))
                choices.Add(Localiser.GetText("TM.msg.Remlapdel", "Remove the link and permanently delete the picture file"))
                Dim rememberChoice As Boolean = True
                action = CType(MessageDialog.ShowChoiceWithRemember(message, choices, 1, RememberMode.None, rememberChoice), ExportResult)
            Else
                If MessageDialog.ShowConfirmation(MessageBoxIcon.Question, Localiser.GetText("TM.msg.CRemtcpic", "CONFIRMATION: Remove the clicked picture?"), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                    action = ExportResult.Cancel
                Else
                    action = ExportResult.Computer
                End If
            End If
            If action <> ExportResult.Cancel Then
                Dim pathsToConsider As New HashSet(Of FilePath2)(PathComparer2.Instance)
                Dim fileChanges As New List(Of TagChangeRecord)
                Dim change As New TrackSelection("Remove Artwork")
                For Each t As MediaFile In tracksToProcess
                    ' Tracks with no slot at artIndex are skipped. For each other track, the
                    ' embedded picture list is fetched and the file path recorded before alye
                    ' removes the descriptor, and slot 0 is reset before the removal.
                    If artIndex < t.Artwork.alxw() Then
                        Dim existingArt As List(Of PictureInfo) = Nothing
                        Dim pic As ArtworkLink = t.Artwork(artIndex)
                        If pic.IsEmbeddedInFile() Then
                            existingArt = t.GetArtworkList()
                        End If
                        If pic.HasEmbedding() Then
                            pathsToConsider.Add(pic.GetPathFor(t))
                        End If
                        If artIndex = 0 Then
                            ArtworkService2.ResetTrackArtwork(t)
                        End If
                        t.Artwork.alye(artIndex)
                        ' A tag write is queued only when the embedded list actually had that
                        ' index, so link-only artwork changes just the saved metadata.
                        If existingArt IsNot Nothing AndAlso artIndex < existingArt.Count Then
                            existingArt.RemoveAt(artIndex)
                            fileChanges.Add(New TagChangeRecord(t, existingArt, change))
                        End If
                        TrackLibrary.SaveMetadata(t)
                    End If
                Next
                If fileChanges.Count > 0 Then
                    TrackLibrary.QueueTagWrites(fileChanges)
                End If
                Program.UpdateTracks(tracksToProcess, TagCode.Artwork, False)
                ' Files are deleted only after metadata is saved and the views are updated, and
                ' only those paths that SelectUncoveredPaths returns from the collected set.
                If action = ExportResult.Computer Then
                    For Each fp As FilePath2 In TrackLibrary.SelectUncoveredPaths(pathsToConsider)
                        FileServices.FileServices.FileService.yqf(fp, True)
                    Next
                End If
            End If
        End If
    End Sub

    Public Shared Function GetArtworkFolderName() As String
        ' Returns the configured artwork providers formatted by
        ' ProviderDialogs.FormatProviderList.
        Return ProviderDialogs.FormatProviderList(TagSettings.ArtworkSettings.Providers)
    End Function

    Public Shared Function ShowArtworkProviders(ByVal form As Form) As DialogOutcome
        ' The four built-in sources come first, followed by plugin sources, and all are offered
        ' against the current Providers setting.
        Dim cs As New List(Of ArtworkSourceKind)(New ArtworkSourceKind() {ArtworkSourceKind.FanArt, ArtworkSourceKind.ItunesArtwork, ArtworkSourceKind.Deezer, ArtworkSourceKind.BingArtwork})
        cs.AddRange(PluginManager.GetSourcePlugins())
        Return ProviderDialogs.ShowProviderDialog(form, Localiser.GetText("Main.msg.Artwork", "Artwork Providers"), Localiser.GetText("Main.msg.aris", "enable and order the priority where artwork is retrieved from:"), cs.ToArray(), TagSettings.ArtworkSettings.Providers)
    End Function

    ''' <summary>
    ''' Returns only the file name of a PNG chosen inside the icons folder. It shows an error and
    ''' returns Nothing when the folder is empty, and returns Nothing on cancel.
    ''' </summary>
    Public Shared Function BrowseIconFile(ByVal owner As IWin32Window, ByVal dialogTitle As String, ByVal fileName As String) As String
        Dim cfg As FolderPath = CacheFolders.EnsureIconsFolder()
        If cfg.IsEmpty() Then
            MessageDialog.ShowError(Localiser.GetText("CB.msg.Noicfnd", "No icons found - create an Icons folder where MusicBee is installed"))
        Else
            Using ofd As New OpenFileDialog
                ofd.Title = dialogTitle
                ofd.Filter = "Icon Images (*.png)|*.png"
                ofd.DefaultExt = ".png"
                ofd.FileName = fileName
                Dim f As FilePath2
                Do
                    ' InitialDirectory is reset on each pass so a rejected pick elsewhere reopens
                    ' in the icons folder.
                    ofd.InitialDirectory = CStr(cfg)
                    If ofd.ShowDialog(owner) <> DialogResult.OK Then
                        Return Nothing
                    End If
                    f = New FilePath2(ofd.FileName)
                    ' True only when the chosen file's directory equals the icons folder; any
                    ' other location shows the error and loops.
                    If Not (f.GetDirectory() <> cfg) Then
                        Return f.GetFileName()
                    End If
                    MessageDialog.ShowError(Localiser.GetText("CB.msg.OiciMBf", "Only icons in the MusicBee icon folder can be selected"))
                Loop
            End Using
        End If
        Return Nothing
    End Function
End Class
