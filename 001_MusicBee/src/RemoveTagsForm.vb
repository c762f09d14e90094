' Holds a form that strips tags from media files, a List subclass that carries a marker index,
' shared clipboard state for copied tracks and images, and a form for picking network shares.
' LoadTracks sets the track list that OnShown and the tag form's OK handler read. A background
' thread gathers tag names from the files and hands a sorted, labelled list back to the UI thread.
' OK then either strips every tag or builds per-format change records for the chosen names.
' Clipboard state lives in shared fields, so it is global to the process. The share form fills the
' caller's list from checked tree nodes, and PromptForShare edits
' DeviceConfiguration.DriveMappings directly.
#Region "Imports"

Imports System.IO
Imports System.Threading
Imports MusicBee.Media

#End Region

Friend NotInheritable Class RemoveTagsForm
    Inherits FormBase

#Region "Fields"

    ''' <summary>
    ''' Set when closing begins; the loader's UI callback checks it so that it leaves the controls
    ''' of a closing form alone.
    ''' </summary>
    Private _isClosing As Boolean
    Private _tracks As List(Of MediaFile)
    ''' <summary>
    ''' Background thread started by LoadTracks; OnFormClosing aborts it if it is still running.
    ''' </summary>
    Private _loadThread As Thread

#Region "Designer Variables"

    ''' <summary>
    ''' Files changed by the last OK: every track in remove-all mode, otherwise only the tracks with
    ''' at least one matched tag.
    ''' </summary>
    Public ProcessedCount As Integer

#End Region

#End Region

#Region "Private Designer Variables"

    ''' <summary>
    ''' Started in OnShown over the loaded tracks and stopped in Dispose; OnOkClick asks it to
    ''' confirm before any change is made.
    ''' </summary>
    Private ReadOnly _updateChecker As FileUpdateChecker
    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _tagComboBox As ComboBoxControl
    Private ReadOnly _removeSelectedCheckBox As CheckBoxControl
    Private ReadOnly _removeAllCheckBox As CheckBoxControl

    Private ReadOnly _messageLabel As TextLabel
    Private ReadOnly _okButton As MessageButton
    Private ReadOnly _cancelButton As MessageButton

    Private ReadOnly _errorProvider As ErrorProvider

#End Region

#Region "Overridden Form Events"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me._updateChecker.StopWorker()
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' The flag is set before the abort, so a UI callback that is already queued sees it and
        ' returns.
        Me._isClosing = True
        If Me._loadThread IsNot Nothing AndAlso Me._loadThread.IsAlive Then
            Me._loadThread.Abort()
            Me._loadThread = Nothing
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        Me._updateChecker.StartCheck(Me._tracks, Me._errorProvider, Me._okButton, 1024)
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        ' Bounds are stored only once a window handle exists, so moves made while the form is
        ' being built are not saved under "tRem.Bounds".
        If Me.IsHandleCreated Then DialogStateStore.SetState("tRem.Bounds", Me.amne())
    End Sub

#End Region

#Region "Public Methods"

    Public Sub LoadTracks(ByVal tracks As List(Of MediaFile))
        ' The wait cursor and loading text are shown, and Update forces a repaint before the
        ' thread starts, because this method returns at once; the UI callback restores the cursor.
        Me.Cursor = Cursors.WaitCursor
        Me._tracks = tracks
        Me._messageLabel.Text = Localiser.GetText("Main.msg.Plwalo", "Please wait, loading...")     ' 'Please wait, loading...'
        Me.Update()
        Me._loadThread = New Thread(
            Sub()
                Try
                    Dim commonTags As HashSet(Of String) = Nothing
                    Dim commonTagNames As Dictionary(Of String, String)

                    ' The set uses the default comparer, so names that differ only in case are
                    ' both kept.
                    commonTags = New HashSet(Of String)

                    Dim n As Integer = 0
                    For Each item In tracks
                        n += 1
                        ' The counter reaches 64 on the 64th track and exits before reading it, so
                        ' at most 63 tracks are sampled; names found only in later tracks are not
                        ' offered.
                        If n = 64 Then
                            Exit For
                        End If

                        ' MP3 files are read twice, once for the Id3V2 block and once for the Ape2
                        ' block, and names from both go into one set; other file types are read
                        ' once with TagFormats.None.
                        If TagReader.ggd(item.Path) = FileType.Mp3 Then
                            For Each field In TagReader.ggm(item.Path, TagFormats.Id3V2)
                                ' Entries with no ajwp, entries whose ajwr is a PictureInfo, and
                                ' names already collected are skipped.
                                If field.ajwp Is Nothing OrElse TypeOf field.ajwr Is PictureInfo OrElse commonTags.Contains(
                                    field.ajwp) Then
                                    Continue For
                                End If

                                commonTags.Add(field.ajwp)
                            Next

                            For Each field In TagReader.ggm(item.Path, TagFormats.Ape2)
                                If field.ajwp Is Nothing OrElse TypeOf field.ajwr Is PictureInfo OrElse commonTags.Contains(
                                    field.ajwp) Then
                                    Continue For
                                End If

                                commonTags.Add(field.ajwp)
                            Next
                        Else
                            For Each field In TagReader.ggm(item.Path, TagFormats.None)
                                If field.ajwp Is Nothing OrElse TypeOf field.ajwr Is PictureInfo OrElse commonTags.Contains(
                                    field.ajwp) Then
                                    Continue For
                                End If

                                commonTags.Add(field.ajwp)
                            Next
                        End If
                    Next

                    ' Maps an ajwr string to its ajwp label, ignoring case; when both sources hold
                    ' the same key, the first one read (from ru.gmg) is kept.
                    commonTagNames = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each field In TagReader.MediaCatalog.ru.gmg()
                        If Not commonTagNames.ContainsKey(DirectCast(field.ajwr, String)) Then
                            commonTagNames.Add(DirectCast(field.ajwr, String), field.ajwp)
                        End If
                    Next

                    For Each field In TagReader.MediaCatalog.rn.giy()
                        If Not commonTagNames.ContainsKey(DirectCast(field.ajwr, String)) Then
                            commonTagNames.Add(DirectCast(field.ajwr, String), field.ajwp)
                        End If
                    Next

                    Dim findPropertyDef As ContactRecord = Nothing

                    ' Each name gets a suffix of two spaces and a bracketed label. The label comes
                    ' from the map above, or else from a custom tag defined for Mp3 and then M4A;
                    ' names with neither stay bare. OnOkClick strips the suffix by finding the
                    ' first "  (".
                    Dim names = New List(Of String)(commonTags)
                    For num = 0 To names.Count - 1
                        Dim s As String = Nothing
                        If commonTagNames.TryGetValue(names(num), s) Then
                            names(num) += "  (" + s + ")"
                        Else
                            findPropertyDef = TagReader.MediaCatalog.CustomTags.glv(names(num), FileType.Mp3)
                            If findPropertyDef Is Nothing Then
                                findPropertyDef = TagReader.MediaCatalog.CustomTags.glv(names(num), FileType.M4A)
                            End If
                            If findPropertyDef IsNot Nothing Then
                                names(num) += "  (" + findPropertyDef.Name + ")"
                            End If
                        End If
                    Next

                    ' Sorting happens after labelling and ignores case, so the order follows the
                    ' raw name first.
                    names.Sort(StringComparer.OrdinalIgnoreCase)

                    ' Control updates are marshalled to the UI thread; the _isClosing check skips
                    ' them if the form began closing in the meantime.
                    Program.InvokeOnUi(
                    Sub()
                        If Me._isClosing Then Return
                        ' The message counts all tracks passed in, not only the ones sampled.
                        Me._messageLabel.Text = String.Format(Localiser.GetPluralText("tRem.msg.Rtft", "Remove tags for the {0}?", tracks.Count, "{0}"), TextUtilities.FormatCount(CountKind.Files, tracks.Count))  ' 'Remove tags for the {0}?'
                        Me._removeAllCheckBox.SetEnabled(True)
                        Me._removeSelectedCheckBox.SetEnabled(True)
                        Me._tagComboBox.SetEnabled(True)
                        Me._tagComboBox.slu(names.ToArray())
                        Me._tagComboBox.FocusControl()
                        Me.Cursor = Cursors.Default
                    End Sub)
                Catch ex As Exception
                    ' A failure is only logged, so on that path the controls are never enabled by
                    ' the callback and the cursor is not reset here.
                    ErrorLog.WriteExceptionToLog(ex)
                End Try
            End Sub) With {
            .IsBackground = True
        }
        Me._loadThread.Start()
    End Sub

#End Region

#Region "Private Methods"

    Private Sub OnTagTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Any edit to the tag text re-enables OK, which OnOkClick disables when the update check
        ' is not confirmed.
        Me._okButton.EnabledFlag = True
    End Sub

    Private Sub OnRemoveSelectedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The combo box is enabled only while the selected-tags option is ticked.
        Me._tagComboBox.EnabledFlag = Me._removeSelectedCheckBox.aoju
        Me._okButton.EnabledFlag = True
    End Sub

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs)
        ' When the update check is not confirmed, OK is disabled and the form stays open with
        ' nothing changed.
        If Not Me._updateChecker.ConfirmUpdate() Then
            Me._okButton.EnabledFlag = False
            Return
        End If
        Me.Cursor = Cursors.WaitCursor

        Me.ProcessedCount = 0

        ' The remove-all path calls TagReader.ggr directly for each track and counts every track.
        If Me._removeAllCheckBox.aoju Then
            For Each track In Me._tracks
                ' When PlaybackService.ajif reports True for the track,
                ' NowPlayingQueue.SaveCurrentTrack runs first.
                If PlaybackService.ajif(track) Then NowPlayingQueue.SaveCurrentTrack()
                TagReader.ggr(track)
                Me.ProcessedCount += 1
            Next
        Else
            ' The combo text is parsed as a semicolon list. Items are trimmed, blanks are dropped,
            ' and anything from the first "  (" is cut off; for example "Foo  (Bar); ;Baz" yields
            ' Foo and Baz. The loop runs backwards so that RemoveAt does not shift items still to
            ' be visited.
            Dim songs = New List(Of String)(Me._tagComboBox.Text.Split(";"c))
            For i = songs.Count - 1 To 0 Step -1
                songs(i) = songs(i).Trim()
                If songs(i).Length = 0 Then
                    songs.RemoveAt(i)
                    Continue For
                End If
                Dim index = songs(i).IndexOf("  (", StringComparison.Ordinal)
                If index = -1 Then Continue For
                songs(i) = songs(i).Substring(0, index)
            Next
            If songs.Count > 0 Then
                Dim tags = songs.ToArray
                ' All change records share one TrackSelection, titled from the Remove Tags menu
                ' text.
                Dim selection = New TrackSelection(Localiser.GetText("Main.menu.ReTa", "Remove Tags"))   ' "Remove Tags"
                Dim undoChangedFiles = New List(Of TagChangeRecord)
                Dim showErrorMessage As Boolean = False
                For Each data In Me._tracks
                    ' Each track is cloned, and the clone is what the change record holds and what
                    ' the lyrics flags are updated on.
                    data = data.Clone()
                    Dim item = New TagChangeRecord(data, selection)
                    Dim undoFileChanged As Boolean = False
                    If TagReader.ggd(data.Path) = FileType.Mp3 Then
                        Dim removed As Boolean = False
                        ' Records the ajwq of every ID3 entry read, matched or not, so the later
                        ' re-read appends only codes not seen here.
                        Dim removedTags = New List(Of TagCode)()
                        Dim currentTags = TagReader.ggm(data.Path, TagFormats.Id3V2)
                        If currentTags.Count > 0 Then
                            ' The backward walk allows RemoveAt. Entries with no name and picture
                            ' entries drop out of the list. A name that matches a requested tag,
                            ' ignoring case, is replaced by an entry with a Nothing value, and the
                            ' inner loop stops at the first match.
                            For n = currentTags.Count - 1 To 0 Step -1
                                Dim tag = currentTags(n)
                                removedTags.Add(tag.ajwq)
                                If tag.ajwp Is Nothing OrElse TypeOf tag.ajwr Is PictureInfo Then
                                    currentTags.RemoveAt(n)
                                Else
                                    For x = tags.Length - 1 To 0 Step -1
                                        If String.Compare(tag.ajwp, tags(x), StringComparison.OrdinalIgnoreCase) = 0 Then
                                            removed = True
                                            ' A Lyrics match clears the plain lyrics flag and
                                            ' keeps the synched one; a SynchronisedLyrics match
                                            ' does the opposite, both through aejh.
                                            If tag.ajwq = TagCode.Lyrics Then
                                                data.aejh(False, data.HasSynchedLyrics())
                                            ElseIf tag.ajwq = TagCode.SynchronisedLyrics Then
                                                data.aejh(data.HasLyricsY(), False)
                                            ElseIf tag.ajwq = TagCode.FileCueSheet Then
                                                ' A cue sheet match drops the cached cue for the
                                                ' library track and later triggers
                                                ' StatusReporter.ioi.
                                                showErrorMessage = True
                                                CueSheetCache.RemoveCachedCue(TrackLibrary.GetTrack(data.Path))
                                            End If
                                            currentTags(n) = New SelectionItem(tag.ajwp, tag.ajwq, Nothing)
                                            Exit For
                                        End If
                                    Next
                                End If
                            Next

                            ' The file is reopened and read through ru.gmn only when something
                            ' matched; entries whose code was absent from the first read are
                            ' appended, so the record's list includes them too.
                            If removed Then
                                undoFileChanged = True
                                Using fs = DeviceRegistry.OpenFile(data.Path, FileOptions.None)
                                    For Each tag In TagReader.MediaCatalog.ru.gmn(fs, True)
                                        If Not removedTags.Contains(tag.ajwq) Then
                                            currentTags.Add(tag)
                                        End If
                                    Next
                                End Using
                                item._selections = currentTags
                                item._report = TagFormats.Id3V2
                                undoChangedFiles.Add(item)
                            End If
                        End If

                        ' The Ape2 block is checked separately with the flag reset. Matches use
                        ' Array.Exists over the requested names, and there is no lyrics handling
                        ' here.
                        currentTags = TagReader.ggm(data.Path, TagFormats.Ape2)
                        If currentTags.Count > 0 Then
                            removed = False
                            For n = currentTags.Count - 1 To 0 Step -1
                                Dim tag = currentTags(n)
                                If tag.ajwp Is Nothing OrElse TypeOf tag.ajwr Is PictureInfo Then
                                    currentTags.RemoveAt(n)
                                ElseIf Array.Exists(tags, Function(name) String.Compare(tag.ajwp, name, StringComparison.OrdinalIgnoreCase) = 0) Then
                                    removed = True
                                    currentTags(n) = New SelectionItem(tag.ajwp, tag.ajwq, Nothing)
                                    If tag.ajwq = TagCode.FileCueSheet Then
                                        showErrorMessage = True
                                        CueSheetCache.RemoveCachedCue(TrackLibrary.GetTrack(data.Path))
                                    End If
                                End If
                            Next
                            If removed Then
                                undoFileChanged = True
                                item._selections = currentTags
                                item._report = TagFormats.Ape2
                                undoChangedFiles.Add(item)
                            End If
                        End If
                    Else
                        ' Other file types have one block read with TagFormats.None; the flag is
                        ' set on the first match, and the record is added once after the loop.
                        Dim currentTags = TagReader.ggm(data.Path, TagFormats.None)
                        For n = currentTags.Count - 1 To 0 Step -1
                            Dim tag = currentTags(n)
                            If tag.ajwp Is Nothing OrElse TypeOf tag.ajwr Is PictureInfo Then
                                currentTags.RemoveAt(n)
                                Continue For
                            End If
                            For i = 0 To tags.Length - 1
                                If String.Compare(tags(i), tag.ajwp, StringComparison.OrdinalIgnoreCase) = 0 Then
                                    undoFileChanged = True

                                    If tag.ajwq = TagCode.Lyrics Then
                                        ' Here a Lyrics match clears both lyrics flags.
                                        data.aejh(False, False)
                                    ElseIf tag.ajwq = TagCode.FileCueSheet Then
                                        showErrorMessage = True
                                        CueSheetCache.RemoveCachedCue(TrackLibrary.GetTrack(data.Path))
                                    End If

                                    currentTags(n) = New SelectionItem(tag.ajwp, tag.ajwq, Nothing)
                                    Exit For
                                End If
                            Next
                        Next

                        If undoFileChanged Then
                            item._selections = currentTags
                            item._report = TagFormats.None
                            undoChangedFiles.Add(item)
                        End If
                    End If
                    ' ProcessedCount counts files with at least one match, not individual tags.
                    If undoFileChanged Then Me.ProcessedCount += 1
                Next

                ' All change records go to TrackLibrary.QueueTagWrites in a single call after the
                ' loop.
                TrackLibrary.QueueTagWrites(undoChangedFiles)

                If showErrorMessage Then StatusReporter.ioi(Nothing)
            End If
        End If

        ' OK is reported even when no names were parsed or no file matched.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub OnCancelClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
    End Sub

#End Region
End Class

''' <summary>
''' A list that also carries a Marker index, -1 by default. The single-item constructor sets it to
''' 0, and the sequence constructor stores the given index without checking it against the count.
''' </summary>
Friend NotInheritable Class IndexedList(Of T)
    Inherits List(Of T)
    Public Marker As Integer = -1
    Public Sub New()
    End Sub
    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub
    Public Sub New(ByVal items As IEnumerable(Of T), ByVal markerIndex As Integer)
        MyBase.New(items)
        Me.Marker = markerIndex
    End Sub
    Public Sub New(ByVal item As T)
        MyBase.New(New T() {item})
        Me.Marker = 0
    End Sub
End Class

Friend NotInheritable Class ClipboardHelper
    ''' <summary>
    ''' Shared fields, so one clipboard state serves the whole process; Reset clears all three.
    ''' </summary>
    Public Shared _operation As ClipboardOperation = ClipboardOperation.None
    Public Shared _location As FolderPath
    Public Shared _copiedTracks As List(Of MediaFile) = Nothing

    Public Shared Sub Reset()
        _operation = ClipboardOperation.None
        _copiedTracks = Nothing
        _location = FolderPath.Empty
    End Sub

    ''' <summary>
    ''' Sets the operation and folder but leaves the copied track list as it was.
    ''' </summary>
    Public Shared Sub SetOperationAndLocation(ByVal operation As ClipboardOperation, ByVal location As FolderPath)
        _operation = operation
        _location = location
    End Sub

    ''' <summary>
    ''' Keeps the track list in shared state and also places the file paths on the system clipboard
    ''' as a FileDrop.
    ''' </summary>
    Public Shared Sub CopyTracks(ByVal operation As ClipboardOperation, ByVal tracks As List(Of MediaFile))
        _operation = operation
        _copiedTracks = tracks
        ' An empty list gives a zero-length array and therefore an empty file drop.
        Dim s(tracks.Count - 1) As String
        For n = 0 To tracks.Count - 1
            s(n) = CStr(tracks(n).Path)
        Next
        Dim dataObject = New DataObject(DataFormats.FileDrop, s)
        ' The 4-byte value stored as "Preferred DropEffect" tells a shell paste which operation
        ' was chosen: its first byte differs for Copy and for every other operation, and the
        ' remaining bytes stay zero.
        Dim effect = New Byte() {If(_operation = ClipboardOperation.Copy, CType(5, Byte), CType(2, Byte)), 0, 0, 0}
        Dim dropEffect = New MemoryStream(4)
        dropEffect.Write(effect, 0, effect.Length)
        dataObject.SetData("Preferred DropEffect", dropEffect)
        Clipboard.SetDataObject(dataObject)
    End Sub

    ''' <summary>
    ''' Podcast counts as a main view here but is rejected by CanPasteTracksTo: IsMainView(Podcast)
    ''' is True while CanPasteTracksTo(Podcast) is False.
    ''' </summary>
    Public Shared Function IsMainView(ByVal kind As PlaylistKind) As Boolean
        Select Case kind
            Case PlaylistKind.Music, PlaylistKind.AudioBooks, PlaylistKind.Video, PlaylistKind.Podcast, PlaylistKind.Inbox, PlaylistKind.SearchResults, PlaylistKind.NowPlaying,
                 PlaylistKind.Playlist, PlaylistKind.ComputerFiles
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Shared Function CanPasteTracksTo(ByVal kind As PlaylistKind) As Boolean
        ' Pasting needs both a recorded operation and a track list, so after Reset or before any
        ' CopyTracks this returns False for every kind.
        If _operation = ClipboardOperation.None OrElse _copiedTracks Is Nothing Then
            Return False
        Else
            Select Case kind
                Case PlaylistKind.Music, PlaylistKind.AudioBooks, PlaylistKind.Video, PlaylistKind.Inbox, PlaylistKind.SearchResults, PlaylistKind.NowPlaying, PlaylistKind.Playlist,
                     PlaylistKind.ComputerFiles
                    Return True
                Case Else
                    Return False
            End Select
        End If
    End Function

    Public Shared Function ClipboardHasImage() As Boolean
        ' Checks for a bitmap first, then for any file in a FileDrop list that TagReader.gex
        ' accepts; any clipboard exception yields False.
        Try
            If Clipboard.GetDataObject().GetDataPresent(DataFormats.Bitmap) Then Return True
            If Clipboard.GetDataObject().GetDataPresent(DataFormats.FileDrop) Then
                Dim files() As String = CType(Clipboard.GetDataObject().GetData(DataFormats.FileDrop), String())
                For n = 0 To files.Length - 1
                    If TagReader.gex(CType(files(n), FilePath2)) Then Return True
                Next
            End If
        Catch
        End Try
        Return False
    End Function

    Public Shared Sub SetClipboardImage(ByVal image As ByteBuffer)
        ' Empty data clears the clipboard instead of setting an image.
        If Not image.HasData() Then
            Clipboard.Clear()
            Return
        End If

        ' The bitmap built by ImageLoader.ezo is disposed once Clipboard.SetImage has taken it.
        Using bmp As Bitmap = ImageLoader.ezo(image)
            Clipboard.SetImage(CType(bmp, Image))
        End Using
    End Sub

    Public Shared Function GetClipboardImage() As Bitmap
        Try
            ' Uses the same order as ClipboardHasImage: a bitmap first, then the first dropped
            ' file that gex accepts; errors return Nothing.
            If Clipboard.GetDataObject().GetDataPresent(DataFormats.Bitmap) Then Return CType(Clipboard.GetImage(), Bitmap)
            If Clipboard.GetDataObject().GetDataPresent(DataFormats.FileDrop) Then
                For Each file As FilePath2 In Clipboard.GetFileDropList()
                    If TagReader.gex(file) Then Return ImageLoader.ezm(file)
                Next
            End If
        Catch
        End Try
        Return Nothing
    End Function

    Public Shared Function GetClipboardImageData() As ByteBuffer
        Try
            If Clipboard.GetDataObject().GetDataPresent(DataFormats.Bitmap) Then
                Using bmp As Bitmap = CType(Clipboard.GetImage(), Bitmap)
                    ' A clipboard bitmap is re-encoded as JPEG through ImageLoader.ezu, while a
                    ' file from a drop list goes through ImageLoader.fab.
                    Return ImageLoader.ezu(bmp, System.Drawing.Imaging.ImageFormat.Jpeg, Nothing)
                End Using
            End If
            If Clipboard.GetDataObject().GetDataPresent(DataFormats.FileDrop) Then
                For Each file As FilePath2 In Clipboard.GetFileDropList()
                    If TagReader.gex(file) Then Return ImageLoader.fab(file)
                Next
            End If
        Catch
        End Try
        Return Nothing
    End Function
End Class

Friend NotInheritable Class NetworkShareForm
    Inherits FormBase

#Region "Private Designer Variables"

    Private ReadOnly _scrollHost As ScrollHost
    Private ReadOnly _addButton As MessageButton
    Private ReadOnly _okButton As MessageButton
    Private ReadOnly _cancelButton As MessageButton
    Private ReadOnly _shareTree As ShareTree

    Private ReadOnly _titleLabel As TextLabel
    Private ReadOnly _pathLabel As TextLabel

    Private ReadOnly _pathTextBox As TextBoxControl

#End Region

#Region "fields"

    ''' <summary>
    ''' False until the first LoadShares finishes; until then, node expansion runs without changing
    ''' the cursor.
    ''' </summary>
    Private _isLoaded As Boolean

    ''' <summary>
    ''' The caller's list, filled in place: OnOkClick clears it and refills it from the tree, and
    ''' OnAddShareClick inserts into it.
    ''' </summary>
    Private _shares As SortedItemList
    Private _columns() As TreeItem
    Private _mode As DialogMode

    Private ReadOnly _focusFilter As WebBrowserFocusFilter

#End Region

#Region "public methods"

    Public Sub LoadShares(ByVal shares As SortedItemList, ByVal mode As DialogMode)
        ' Uses the Owner's cursor, so the form needs an owner when this runs; the Finally restores
        ' the cursor even if loading throws.
        Me.Owner.Cursor = Cursors.WaitCursor

        Try
            Me._columns = LibraryOps.BuildEntries(mode, True)
            Me._shares = shares
            Me._mode = mode

            Me._shareTree.SetColumnHeaders(Me._columns)

            ' Each share found in the tree is checked together with its subtree; paths with no
            ' matching node are skipped silently.
            For Each i As FolderPath In shares
                Dim node As CheckTree.NodeHandle = LibraryOps.FindNode(Me._shareTree.Nodes.RootNode, i)
                If node IsNot Nothing Then node.SetCheckedCascade(True)
            Next

            Me._shareTree.UpdateScrollBars()
            Me._shareTree.Invalidate()

            Me._isLoaded = True
        Finally
            Me.Owner.Cursor = Cursors.Default
        End Try
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        Me._pathTextBox.FocusControl()
    End Sub

    Private Sub OnPanelPaint(ByVal sender As Object, ByVal e As PaintEventArgs)
        ' Paints two strips of height ScaleTable(2), one under the title label and one under the
        ' share tree, plus a border-coloured line along the lower edge of the second strip.
        BarImageRenderer.Shell.xrd.yaw.hac.gzj(e.Graphics, New Rectangle(0, Me._titleLabel.BottomEdge, Me.Width, DisplayScale.ScaleTable(2)))
        BarImageRenderer.Shell.xrd.yaw.hac.gzj(e.Graphics, New Rectangle(0, DirectCast(Me._shareTree, ScrollHost).BottomEdge, Me.Width, DisplayScale.ScaleTable(2)))
        BarImageRenderer.Shell.xtk.RenderHelper.gzm(e.Graphics, ColorRole.Border, 0, DirectCast(Me._shareTree, ScrollHost).BottomEdge + DisplayScale.ScaleTable(2), Me.Width, DirectCast(Me._shareTree, ScrollHost).BottomEdge + DisplayScale.ScaleTable(2))
    End Sub

    Private Sub OnTreeNodeExpanding(ByVal sender As Object, ByVal e As TrackSelectionEventArgs)
        ' Children are loaded on demand, and the wait cursor is shown only after the initial load.
        If Me._isLoaded Then
            Me.Cursor = Cursors.WaitCursor

            Try
                LibraryOps.LoadChildren(e.Selection)
            Finally
                Me.Cursor = Cursors.Default
            End Try
        Else
            LibraryOps.LoadChildren(e.Selection)
        End If
    End Sub

    Private Sub OnTreeKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        Me._shareTree.SelectNodeByKey(CStr(e.KeyChar), TreeFlags.None)
    End Sub

    Private Sub OnPathKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Only Enter is handled, and it is consumed so the text box never receives the keypress.
        If e.KeyCode <> Keys.Enter Then Return
        e.Handled = True
        e.SuppressKeyPress = True
        ' Text of two characters or fewer, or text that FileSearch.yqw rejects, is ignored.
        If Me._pathTextBox.Text.Length <= 2 OrElse Not FileServices.FileServices.FileSearch.yqw(CType(Me._pathTextBox.Text, FolderPath)) Then Return

        Dim node As CheckTree.NodeHandle = LibraryOps.FindNode(Me._shareTree.Nodes.RootNode, New FolderPath(Me._pathTextBox.Text))
        If node Is Nothing Then Return

        node.SetCheckedCascade(True)

        Me._shareTree.UpdateScrollBars()
        Me._shareTree.Invalidate()
    End Sub

    Private Sub OnAddShareClick(ByVal sender As Object, ByVal e As EventArgs)
        ' An empty result means the prompt was cancelled or rejected. Otherwise the share is
        ' inserted and the tree's check states are rebuilt from the whole list.
        Dim server = PromptForShare(Me)
        If server.IsEmpty() Then Return

        Me._shares.InsertSorted(server)
        Me.LoadShares(Me._shares, Me._mode)
    End Sub

    Private Sub OnOkClick(ByVal sender As Object, ByVal e As EventArgs)
        ' The list is rebuilt from scratch, working down from the top-level nodes.
        Me._shares.Clear()

        For n As Integer = 0 To Me._shareTree.Nodes.RootNode.GetChildCount() - 1
            CollectCheckedShares(Me._shareTree.Nodes.RootNode.GetChild(n))
        Next

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' A node for which IsChecked is False is skipped along with its subtree. A fully checked node
    ''' with a tag adds its path and stops only when the tag is a MediaNode2 with a non-empty path;
    ''' otherwise it adds nothing and does not descend. Any other node descends into its loaded
    ''' children.
    ''' </summary>
    Private Sub CollectCheckedShares(ByVal node As CheckTree.NodeHandle)
        If Not node.IsChecked() Then Return

        If node.GetCheckState() = CheckState.Checked AndAlso node.GetTag() IsNot Nothing Then
            If TypeOf node.GetTag() Is MediaNode2 Then
                Dim path = CType(node.GetTag(), MediaNode2).GetPath()

                If Not path.IsEmpty() Then
                    Me._shares.InsertSorted(path)
                    Return
                End If
            End If
        ElseIf node.HasLoadedChildren() Then
            For i As Integer = 0 To node.GetChildCount() - 1
                CollectCheckedShares(node.GetChild(i))
            Next
        End If
    End Sub

    Private Sub OnCancelClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

#End Region

#Region "Public Methods"

    Public Shared Function PromptForShare(ByVal owner As IWin32Window) As FolderPath
        ' The dialog is disposed in the Finally on every return path.
        Dim dialog = New SpecialFolderBrowser()

        Try
            dialog.Description = Localiser.GetText("Main.msg.Sans", "Select a network share:")
            dialog.RootFolder = CType(18, Environment.SpecialFolder)

            ' Cancelling, an empty selection, or a folder that FileSearch.yqw rejects each return
            ' FolderPath.Empty; the last case also shows an error.
            If dialog.ShowDialog(owner) <> DialogResult.OK Then Return FolderPath.Empty
            If String.IsNullOrEmpty(CStr(dialog.SelectedFolder)) Then Return FolderPath.Empty
            If Not FileServices.FileServices.FileSearch.yqw(dialog.SelectedFolder) Then
                MessageDialog.ShowError(String.Format(Localiser.GetText("Main.msg.inarns", "'{0}' is not a recognised network share."), dialog.SelectedFolder))
                    '"'{0}' is not a recognised network share."
                Return FolderPath.Empty
            End If
            Dim alreadyContained As Boolean = False
            ' Only the first mapping for which IsUnderPathString or IsUnder holds is handled. An
            ' exact match shows an error and keeps the old mapping. Any other match asks whether
            ' to replace it, keeping it on No and removing it on Yes.
            For i = 0 To DeviceConfiguration.DriveMappings.Count - 1
                Dim share = DeviceConfiguration.DriveMappings(i)
                If share.IsUnderPathString(dialog.SelectedFolder) OrElse share.IsUnder(dialog.SelectedFolder) Then
                    alreadyContained = True
                    If share = dialog.SelectedFolder Then
                        MessageDialog.ShowError(String.Format(Localiser.GetText("Main.msg.Piaamnds", "Path '{0}' is already a mapped network drive share."), dialog.SelectedFolder))
                            'Path '{0}' is already a mapped network drive share."
                        Exit For
                    End If
                    If MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, String.Format(Localiser.GetText("Main.msg.NsiamDywt", "Network share '{0}' is already mapped. Do you want to replace it with '{1}'?"), share, dialog.SelectedFolder), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                            ' "Network share '{0}' is already mapped. Do you want to replace it with '{1}'?"
                        Exit For
                    End If
                    alreadyContained = False
                    DeviceConfiguration.DriveMappings.RemoveAt(i)
                    Exit For
                End If
            Next

            ' alreadyContained stays True after the error or a No, so FolderPath.Empty is
            ' returned. It is False when nothing matched or the old mapping was removed, and the
            ' selection is then added to DriveMappings and returned.
            If alreadyContained Then Return FolderPath.Empty

            DeviceConfiguration.DriveMappings.Add(dialog.SelectedFolder)
            Return dialog.SelectedFolder
        Finally
            dialog.Dispose()
        End Try
    End Function

#End Region

End Class
