' Holds three dialog and menu classes. LibraryImportDialog runs a library import from Windows
' Media Player or iTunes on a background thread. The thread sends progress text to the UI through
' Program.InvokeOnUi, and at the end the dialog reports failed files and closes. Import options
' are copied from the checkboxes, and the inbox setting is written to the shared
' OrganisationSettings, before the thread starts, because the worker reads them from there. For
' iTunes, the XML path must already have been set through the browse button.
' CompactPlayerLayoutForm wraps a NowPlayingOptionsForm, and TagFieldMenu builds a context menu of
' tag fields.
Imports System.Threading

Friend NotInheritable Class LibraryImportDialog
    Inherits FormBase

    ''' <summary>
    ''' Only the two exact strings matched in doImport start an import.
    ''' </summary>
    Private ReadOnly _sourceName As String
    ''' <summary>
    ''' Copied from its checkbox on the UI thread, so the worker does not read the control.
    ''' </summary>
    Private _autoImport As Boolean
    Private _iTunesXmlLocation As FilePath2
    ''' <summary>
    ''' Kept so that stopThread can end a running import from Close or Dispose.
    ''' </summary>
    Private _importThread As Thread
    ''' <summary>
    ''' Written by the worker and read by FinishImport on the UI thread; its Entries count is
    ''' reported as the number of failed files.
    ''' </summary>
    Private _scanResults As TrackSelection2
    Private ReadOnly _sourcePanel As ScrollHost
    Private ReadOnly _importButton As MessageButton
    Private ReadOnly _optionsPanel As ScrollHost
    Private ReadOnly _cbAutoImport As CheckBoxControl
    Private ReadOnly _cbWriteTagsToFiles As CheckBoxControl
    Private ReadOnly _sourceLabel As TextLabel
    Private ReadOnly _locationLabel As TextLabel
    Private ReadOnly _cbRescan As CheckBoxControl
    Private ReadOnly _cbInbox As CheckBoxControl
    Private ReadOnly _importProgress As TextLabel
    Private ReadOnly _statusLabel As TextLabel
    Private ReadOnly _btnClose As MessageButton
    Private ReadOnly _btnBrowse As MessageButton

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Ends a running import before the base class disposes the form.
        stopThread()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub stopThread()

        ' Aborts only a live thread; if the thread never started or has already finished, nothing
        ' happens.
        If _importThread IsNot Nothing AndAlso _importThread.IsAlive Then
            _importThread.Abort()
            _importThread = Nothing

        End If
    End Sub

    Private Sub _btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs)
        promptForITunesXmlLocation()
    End Sub

    ''' <summary>
    ''' Opens in the My Music folder with the standard iTunes library file name filled in.
    ''' Cancelling returns Cancel and leaves the stored location unchanged.
    ''' </summary>
    Private Function promptForITunesXmlLocation() As DialogResult
        Using dlg As New OpenFileDialog
            dlg.DefaultExt = ".xml"
            dlg.InitialDirectory = CStr(AppEnvironment.MyMusicFolder)
            dlg.FileName = CStr(TempFiles.ResolveFile(CType(dlg.InitialDirectory, FolderPath), "iTunes Music Library.xml"))
            ' The first filter matches only that exact file name, and the second matches any XML
            ' file.
            dlg.Filter = "iTunes XML file|iTunes Music Library.xml|XML files (*.xml)|*.xml"
            dlg.FilterIndex = 0
            dlg.Title = Localiser.GetText("IMP.msg.LiXF", "Locate iTunes XML File")
            dlg.ValidateNames = True
            ' Only an existing file can be chosen, so the stored path names a file that existed
            ' when it was picked.
            dlg.CheckFileExists = True

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return DialogResult.Cancel

            _iTunesXmlLocation = CType(dlg.FileName, FilePath2)
            Return DialogResult.OK
        End Using
    End Function

    Private Sub _btnImport_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Locks the options for the whole import. The Close button keeps a normal cursor and gets
        ' the Abort text, which doClose uses to detect a running import.
        _importButton.SetEnabled(False)
        _autoImport = _cbAutoImport.IsChecked
        _btnBrowse.EnabledFlag = False
        Cursor = Cursors.WaitCursor
        _btnClose.Cursor = Cursors.Default

        _optionsPanel.EnabledFlag = False
        _cbInbox.EnabledFlag = False
        _cbRescan.EnabledFlag = False

        ' Written before the thread starts, because doImport passes this shared setting to the
        ' importer.
        OrganisationSettings.AddNewFilesToInbox = _cbInbox.IsChecked
        _btnClose.Text = Localiser.AbortText

        ' A background thread, so an unfinished import does not keep the process alive.
        _importThread = New Thread(AddressOf doImport) With {.IsBackground = True}
        _importThread.Start()
    End Sub

    Private Sub doImport()
        Try
            Select Case _sourceName
                Case "Windows Media Player"
                    _scanResults = AppState.LibraryImporter.ImportFromWindowsMediaPlayer(_autoImport, OrganisationSettings.AddNewFilesToInbox, False, AddressOf updateProgress)
                Case "iTunes"
                    _scanResults = AppState.LibraryImporter.ImportFromITunes(_iTunesXmlLocation, _autoImport, OrganisationSettings.AddNewFilesToInbox, False, AddressOf updateProgress)
            End Select

            ' FinishImport is sent to the UI thread only after a successful import; if an
            ' exception occurs, it is logged and the dialog stays open.
            Program.InvokeOnUi(New MethodInvoker(AddressOf FinishImport))
        Catch ex As Exception
            ErrorLog.ShowStartupError(ex, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Called from the worker for each item. The UI update runs only when currentCount Mod 5 = 1
    ''' (1, 6, 11, ...), which limits repaints. Example: 1236 of 5000 shows "1,236" and "5,000".
    ''' </summary>
    Private Sub updateProgress(ByVal xmlLocation As FilePath2, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal uniqueKey As Integer)
        Dim trd As New MethodInvoker(Sub()
                                         If currentCount Mod 5 = 1 Then
                                             _importProgress.Text = String.Format(Localiser.ProgressFormat, currentCount.ToString("#,##0"), totalCount.ToString("#,##0"))
                                         End If
                                     End Sub)
        Program.InvokeOnUi(trd)
    End Sub

    Private Sub FinishImport()
        StatusReporter.ClearStatus()
        StatusReporter.RefreshView(Nothing)
        If _scanResults.Entries.Count > 0 Then
            ' Any entries left in the scan result are reported as failures, with a formatted
            ' count.
            MessageDialog.ShowError(TextUtilities.FormatCount(CountKind.Number, _scanResults.Entries.Count) & " files failed")
        End If
        Close()
    End Sub

    Private Sub doClose(ByVal sender As Object, ByVal e As EventArgs)
        ' The Abort text marks a running import; cancelling it needs confirmation.
        If _btnClose.Text = Localiser.AbortText Then

            If MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation,
                      Localiser.GetText("IMP.msg.Fasbi-dywt", "Files are still being imported - do you want to abort the import process?"),
                      MessageBoxButtons.YesNo,
                      DialogResult.No) <> DialogResult.Yes Then

                ' Setting DialogResult to None stops the button from closing the form, so the
                ' import continues.
                _btnClose.DialogResult = DialogResult.None
                Return
            End If

            stopThread()
        End If

        ' Reached after a confirmed abort or when no import is running; the dialog closes with
        ' Cancel.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class

Friend NotInheritable Class CompactPlayerLayoutForm
    Inherits DialogFormBase

    Public Sub New(ByVal location As Point, ByVal playerWidth As Integer)

        ' Hosts an options form sized from the player width, and passes the bounds key string and
        ' the starting location to the base.
        MyBase.New(New NowPlayingOptionsForm(playerWidth), "CPL.Bounds", location, False)

        Text = Localiser.GetText("CPL.frm.14E80D0A", "Compact Player Layout")

    End Sub

End Class

Friend NotInheritable Class TagFieldMenu
    Inherits PlacedContextMenu

    ''' <summary>
    ''' Every item shares itemClickedHandler and carries its own tag code; the apostrophe option
    ''' carries TagCode.None.
    ''' </summary>
    Public Sub New(ByVal includeDerivedFields As Boolean, ByVal itemClickedHandler As EventHandler)
        SuspendLayout()

        DisplayScale.ScaleSize(228, 20)

        Size = New Size(122, 25)

        Dim moreMenu As New ScreenAwareMenuItem(Localiser.GetText("Main.menu.More", "More"))
        ' Starts from the editable tags. When derived fields are wanted, it adds the derived codes
        ' and code 100, then sorts again.
        Dim tagCodes As List(Of ColumnDefinition) = TagCache.GetTagList(TagFlags.Editable, True)
        If includeDerivedFields Then
            For Each tagCode As MusicBee.Media.TagCode In TagReader.MediaCatalog.TagRegistry.DerivedTagCodes
                tagCodes.Add(TagCache.GetTagInfo(tagCode))
            Next tagCode
            tagCodes.Add(TagCache.GetTagInfo(CType(100, MusicBee.Media.TagCode)))
            tagCodes.Sort(New ItemComparer3(True))
        End If

        For Each tagCodeName As ColumnDefinition In tagCodes
            Dim tagCode As MusicBee.Media.TagCode = tagCodeName.Code
            ' Skips tags that already have a top-level item, and HasLyrics, so they do not appear
            ' in the More submenu.
            Select Case tagCode
                Case MusicBee.Media.TagCode.Album, MusicBee.Media.TagCode.AlbumArtist, MusicBee.Media.TagCode.Artist
                    Continue For
                Case MusicBee.Media.TagCode.Composer
                    Continue For
                Case MusicBee.Media.TagCode.DiscAndTrackNo
                    Continue For
                Case MusicBee.Media.TagCode.Genre
                    Continue For
                Case MusicBee.Media.TagCode.Grouping
                    Continue For
                Case MusicBee.Media.TagCode.HasLyrics
                    Continue For
                Case MusicBee.Media.TagCode.Title
                    Continue For
                Case MusicBee.Media.TagCode.Publisher
                    Continue For
                Case MusicBee.Media.TagCode.Year
                    Continue For
            End Select

            ' Each remaining tag goes into the More submenu with its label and code.
            moreMenu.DropDownItems.Add(New ScreenAwareMenuItem(tagCodeName.Label, itemClickedHandler, tagCodeName.Code))
        Next tagCodeName

        ' Sixteen top-level items in a fixed order; the index-based hiding below depends on this
        ' order.
        Items.AddRange(New ToolStripItem() {New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.Artist), itemClickedHandler, MusicBee.Media.TagCode.Artist),
            New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.AlbumArtist), itemClickedHandler, MusicBee.Media.TagCode.AlbumArtist),
            New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.Album), itemClickedHandler, MusicBee.Media.TagCode.Album),
            New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.FileBitrate), itemClickedHandler, MusicBee.Media.TagCode.FileBitrate),
            New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.Composer), itemClickedHandler,
                                                       MusicBee.Media.TagCode.Composer), New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.DiscAndTrackNo),
                                                       itemClickedHandler, MusicBee.Media.TagCode.DiscAndTrackNo), New ScreenAwareMenuItem(
                                                       TagCache.GetTagName(MusicBee.Media.TagCode.Genre), itemClickedHandler, MusicBee.Media.TagCode.Genre),
                                                       New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.Grouping),
                                                       itemClickedHandler, MusicBee.Media.TagCode.Grouping), New ScreenAwareMenuItem(
                                                       TagCache.GetTagName(MusicBee.Media.TagCode.Publisher), itemClickedHandler, MusicBee.Media.TagCode.Publisher),
                                                       New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.FileSize),
                                                       itemClickedHandler, MusicBee.Media.TagCode.FileSize), New ScreenAwareMenuItem(
                                                       TagCache.GetTagName(MusicBee.Media.TagCode.FileDuration) & " " & Localiser.GetText("Main.menu.l10secs", "(< 10 secs diff)"),
                                                       itemClickedHandler,
                                                       MusicBee.Media.TagCode.FileDuration), New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.Title),
                                                       itemClickedHandler, MusicBee.Media.TagCode.Title),
                                                       New ScreenAwareMenuItem(TagCache.GetTagName(MusicBee.Media.TagCode.Year), itemClickedHandler,
                                                       MusicBee.Media.TagCode.Year), moreMenu, New ToolStripSeparator(),
                                                       New ScreenAwareMenuItem(Localiser.GetText("Main.menu.Traposts", "Treat apostrophes ' and ’ the same"),
                                                       itemClickedHandler, MusicBee.Media.TagCode.None)
        })

        If Not includeDerivedFields Then
            ' Without derived fields this hides bitrate (3), file size (9), duration (10), the
            ' separator (14) and the apostrophe option (15).
            Items(3).Visible = False
            Items(9).Visible = False
            Items(10).Visible = False
            Items(14).Visible = False
            Items(15).Visible = False
        End If

        ResumeLayout()
    End Sub
End Class
