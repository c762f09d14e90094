' Three classes live here: a single download's state and progress, a dialog that hosts an auto-tag
' panel while files are processed, and the settings page for proxy, download and custom-link
' preferences. DownloadItem holds a status and a byte count, and raises Progress, Finished and
' Stopped events when either changes. ProcessingDialog handles close confirmation, sizing and
' bounds saving, and forwards its other calls to the AutoTagDialog it holds. DownloadSettingsPage
' copies AppSettings2.NetworkSettings into its controls when constructed, validates edits as focus
' leaves each field, and writes every value back in Execute, then pushes the proxy settings into
' NetworkState.
Imports System.Net

''' <summary>
''' One download: its track, the path jobs, the source kind, the destination, the address and name,
''' plus mutable status and byte counters that report changes through events.
''' </summary>
Friend NotInheritable Class DownloadItem
#Region "Member Variables"
    ' Data ctored
    Public ReadOnly Id As Integer
    ''' <summary>
    ''' Shared across all instances; each constructor takes the current value as its Id and advances
    ''' it, so the first item gets 1 and the second gets 2.
    ''' </summary>
    Private Shared _nextId As Integer = 1
    Public ReadOnly CreatedAt As Date
    Public _track As MediaFile = Nothing
    Public _job As FilePath2 = Nothing
    Public _retryJob As FilePath2 = Nothing
    Public _fallbackJob As FilePath2 = Nothing
    Public _output As MediaFile = Nothing
    Public _source As DownloadKind
    Public _target As Destination

    Public ReadOnly _address As String
    Public ReadOnly _name As String

    ''' <summary>
    ''' Read through GetStatus and changed through SetStatus so that the pause flag and the events
    ''' stay consistent with it.
    ''' </summary>
    Private _status As Media.DownloadState
    Public _totalBytes As Long
    Private _bytesDone As Long

    ' Runtime
    Public [Error] As Exception
    Public Retries As Integer
    ''' <summary>
    ''' While set, GetStatus reports Paused whatever _status holds; SetStatus clears it when the
    ''' state becomes Completed, Deleted or Failed.
    ''' </summary>
    Public _isPaused As Boolean = False

    Public Event Finished As FinishedHandler
    Public Event Progress As ProgressHandler
    Public Event Stopped As StoppedHandler
#End Region
    ''' <summary>
    ''' Same as the other constructor, except _totalBytes starts at 0, so GetPercent reports 0 until
    ''' a size is set.
    ''' </summary>
    Sub New(
      ByVal created As Date,
      ByVal track As MediaFile,
      ByVal job As FilePath2,
      ByVal retryJob As FilePath2,
      ByVal fallbackJob As FilePath2,
      ByVal source As DownloadKind,
      ByVal target As Destination,
      ByVal status As Media.DownloadState,
      ByVal address As String,
      ByVal name As String)

        Id = _nextId
        _nextId += 1
        CreatedAt = created
        _retryJob = retryJob
        _job = job
        _track = track
        _output = Nothing
        _fallbackJob = fallbackJob
        _source = source
        _target = target
        _address = address
        _name = name
        _status = status
        _totalBytes = 0
        _bytesDone = 0
    End Sub
    Public Sub New(
      ByVal created As Date,
      ByVal track As MediaFile,
      ByVal job As FilePath2,
      ByVal retryJob As FilePath2,
      ByVal fallbackJob As FilePath2,
      ByVal source As DownloadKind,
      ByVal target As Destination,
      ByVal status As Media.DownloadState,
      ByVal totalBytes As Integer,
      ByVal address As String,
      ByVal name As String)

        Id = _nextId
        _nextId += 1
        CreatedAt = created
        _retryJob = retryJob
        _job = job
        _track = track
        _output = Nothing
        _fallbackJob = fallbackJob
        _source = source
        _target = target
        _address = address
        _name = name
        _status = status
        _totalBytes = totalBytes
        _bytesDone = 0
    End Sub

    Public Delegate Sub StoppedHandler(ByVal item As DownloadItem)
    Public Delegate Sub FinishedHandler(ByVal item As DownloadItem)
    Public Delegate Sub ProgressHandler(ByVal item As DownloadItem)
#Region "Properties"
    ''' <summary>
    ''' Changes to the byte count go through SetBytesDone so that Progress listeners are told; it is
    ''' raised only when the value actually differs.
    ''' </summary>
    Public Function GetBytesDone() As Long
        Return _bytesDone
    End Function
    Public Sub SetBytesDone(ByVal v As Long)
        If v <> _bytesDone Then
            _bytesDone = v
            RaiseEvent Progress(Me)
        End If
    End Sub

    Public Function GetStatus() As Media.DownloadState
        If _isPaused Then Return Media.DownloadState.Paused
        Return _status
    End Function
    ''' <summary>
    ''' A repeated value raises nothing. A new value always raises Finished; Completed also clears
    ''' the track's StatusAlert tag and the pause flag and raises Stopped, while Deleted and Failed
    ''' clear the tag only when a track is present.
    ''' </summary>
    Public Sub SetStatus(ByVal v As Media.DownloadState)
        If v <> _status Then
            _status = v
            Select Case _status
                Case Media.DownloadState.Completed
                    _track.SetTagValue(Media.TagCode.StatusAlert, "")
                    _isPaused = False
                    RaiseEvent Finished(Me)
                    RaiseEvent Stopped(Me)
                Case Media.DownloadState.Deleted, Media.DownloadState.Failed
                    If _track IsNot Nothing Then _track.SetTagValue(Media.TagCode.StatusAlert, "")
                    _isPaused = False
                    RaiseEvent Finished(Me)
                Case Else
                    RaiseEvent Finished(Me)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Reads _status directly, so an item that is paused but still Queued or Download counts as
    ''' active here even though GetStatus returns Paused.
    ''' </summary>
    Public Function IsActive() As Boolean
        Return (_status = Media.DownloadState.Queued) OrElse (_status = Media.DownloadState.Download)
    End Function
#End Region
#Region "Methods"
    ''' <summary>
    ''' The terminal states get fixed text, and Deleted is shown as "Stopped". For other states the
    ''' pause flag wins, then Download, and any remaining state falls back to its enum description.
    ''' </summary>
    Public Function GetStatusText() As String
        Select Case _status
            Case Media.DownloadState.Completed
                Return "Completed"
            Case Media.DownloadState.Failed
                Return "Failed"
            Case Media.DownloadState.Deleted
                Return "Stopped"
            Case Else
                If _isPaused Then
                    Return "Paused"
                ElseIf _status = Media.DownloadState.Download Then
                    Return "Downloading..."
                Else
                    Return EnumHelper.GetDescription(_status)
                End If
        End Select
    End Function
    ''' <summary>
    ''' An unknown size (0) gives 0, and byte counts beyond the total are clamped to 100. Otherwise
    ''' integer division truncates: 1023 of 2048 bytes gives 102300 \ 2048 = 49.
    ''' </summary>
    Public Function GetPercent() As Integer
        If _totalBytes = 0 Then Return 0
        If GetBytesDone() > _totalBytes Then Return 100
        Return CInt(GetBytesDone() * 100 \ _totalBytes)
    End Function


    ''' <summary>
    ''' Goes through GetStatus, so a paused item never reports Completed.
    ''' </summary>
    Public Function IsCompleted() As Boolean
        Return GetStatus() = Media.DownloadState.Completed
    End Function
    Public Function IsDeleted() As Boolean
        Return GetStatus() = Media.DownloadState.Deleted
    End Function
    ''' <summary>
    ''' Sets the status to Download (raising Finished if it changed) and puts the in-progress text
    ''' into the track's StatusAlert tag.
    ''' </summary>
    Public Sub Restart()
        SetStatus(Media.DownloadState.Download)
        _track.SetTagValue(Media.TagCode.StatusAlert, Localiser.DownloadInProgressText)
    End Sub
#End Region

End Class

''' <summary>
''' A form around an AutoTagDialog. Most public members pass straight through to that panel, and the
''' form's own logic covers layout, closing and bounds.
''' </summary>
Friend NotInheritable Class ProcessingDialog
    Inherits FormBase
    Private ReadOnly _tagger As AutoTagDialog
    Private ReadOnly _mode As AutoTagMode
    Private ReadOnly _focusFilter As WebBrowserFocusFilter
    Private ReadOnly _isReady As Boolean
    ''' <summary>
    ''' Layout runs once the handle exists: the panel is positioned from its own size and the client
    ''' area is sized from scaled offsets.
    ''' </summary>
    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        _tagger.Location = ammi(_tagger.Size)
        ClientSize = New Size(amna().Width - DisplayScale.ScaleTable(2), amna().Height + amjq + DisplayScale.ScaleTable(5))
    End Sub
    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        If _tagger._isRunning Then
            ' The abort prompt appears only when the user or the owner form closes the dialog;
            ' other close reasons, such as a system shutdown, go ahead without it.
            If e.CloseReason = CloseReason.UserClosing OrElse e.CloseReason = CloseReason.FormOwnerClosing Then
                Const text As String = "Files are still being processed - do you want to abort?"
                ' Anything other than Yes, including dismissing the box, cancels the close and
                ' leaves processing running.
                If MessageDialog.ShowConfirmation(MessageBoxIcon.Exclamation, Localiser.GetText("tTag.msg.Fasbp-dywt", text), MessageBoxButtons.YesNo, DialogResult.No) <> DialogResult.Yes Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If

        ' Hands focus back to the owner window after a user close, so it comes back to the front.
        If Owner IsNot Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then Owner.Activate()
    End Sub

    ''' <summary>
    ''' Stopping is done through the tagger's LoadOptions call.
    ''' </summary>
    Public Sub StopProcessing()
        _tagger.LoadOptions()
    End Sub
    Public Function GetFiles() As List(Of MediaFile)
        Return _tagger._tracks
    End Function
    Public Function GetOptions() As QueryContext
        Return _tagger.adco
    End Function
    Public Function GetProgress() As Integer
        Return _tagger._updatedCount
    End Function


    Public Sub AddFile(ByVal track As MediaFile)
        _tagger.SetTrack(track)
    End Sub
    Public Sub AddFiles(ByVal tracks As List(Of MediaFile))
        _tagger.SetTracks(tracks)
    End Sub
    ''' <summary>
    ''' Album folder checks begin only once the form is first displayed.
    ''' </summary>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        _tagger.CheckAlbumFolders()
    End Sub
    Private Sub CloseWithResult(ByVal result As DialogResult)
        DialogResult = result
        Close()
    End Sub
    ''' <summary>
    ''' Ignored until _isReady is set; after that, each move or resize re-fits the tagger panel and
    ''' repaints.
    ''' </summary>
    Protected Overrides Sub OnVisualBoundsChanged(ByVal oldBounds As Rectangle, ByVal newBounds As Rectangle)
        If _isReady Then
            _tagger.Bounds = amnc()
            ' Bounds are persisted under "tTagInf.Bounds" only in this one mode.
            If _mode = AutoTagMode.akww Then
                DialogStateStore.SetState("tTagInf.Bounds", amne())
            End If
            Invalidate()
        End If
    End Sub
End Class

''' <summary>
''' Settings page whose constructor fills the controls from NetworkSettings and whose Execute saves
''' them; the handlers in between validate input and mark the page dirty.
''' </summary>
Friend NotInheritable Class DownloadSettingsPage
    Private ReadOnly _filenamePattern As New PathPattern
    ''' <summary>
    ''' Fourteen rows (indexes 0 to 13), paired by index with _linkUrlBoxes; OnLinkKeyDown and
    ''' Execute rely on both arrays staying the same length.
    ''' </summary>
    Private ReadOnly _linkNameBoxes(13) As TextBoxControl
    Private ReadOnly _linkUrlBoxes(13) As TextBoxControl
    Public Sub New()
        InitializeComponent()

        Localiser.ApplyTranslations("Sys", Controls)

        ResizeAndTheme()


        ' Rows are stacked below the name header and overlap by one pixel, because each row
        ' advances by one less than the box height.
        Dim top As Integer = LinkNameHeader.BottomEdge + DisplayScale.ScaleTable(2)
        For i As Integer = 0 To 13
            Dim nameBox As New TextBoxControl() : With nameBox
                .aohh = New Rectangle(LinkNameHeader.LeftEdge, top, LinkUrlHeader.LeftEdge - LinkNameHeader.LeftEdge - DisplayScale.ScaleTable(5), TextBoxControl.ajxq)
                ' Tab order steps by 6 per row, name then URL: row 0 gets 200 and 201, row 1 gets
                ' 206 and 207.
                .TabIndex = 200 + i * 6
                ' The row index is stored in Tag so OnLinkKeyDown knows which row raised the key.
                .Tag = i
                Select Case i
                    Case Else : .Text = AppSettings2.NetworkSettings.CustomLinkNames(i)
                End Select
                .MarkSuppressed()
                AddHandler .KeyDown, AddressOf OnLinkKeyDown
            End With
            _linkNameBoxes(i) = nameBox

            Dim urlBox As New CommandItem2() : With urlBox
                Select Case i
                    ' Only the first URL box gets this sample argument.
                    Case 0 : ._commandArgument = "http://google.com/?q=<Artist>"
                End Select
                .aohh = New Rectangle(LinkUrlHeader.LeftEdge, top, FilenameFormatTextBox.RightEdge - LinkUrlHeader.LeftEdge, TextBoxControl.ajxq)
                .TabIndex = 201 + i * 6
                .Text = AppSettings2.NetworkSettings.CustomLinks(i)
                .Tag = i
                .MarkSuppressed()
                AddHandler .KeyDown, AddressOf OnLinkKeyDown
            End With
            _linkUrlBoxes(i) = urlBox

            top += TextBoxControl.ajxq - 1
        Next i
        ' The footer sits just below the last generated row, so it moves if the row count or
        ' height changes.
        LinksFooter.TopEdge = top + 6

        Controls.AddRange(_linkUrlBoxes)
        Controls.AddRange(_linkNameBoxes)


        ProxyHeading._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        DownloadsHeading._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        LinksHeading._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        LinksHint._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue

        FilenameFormatTextBox.anhy = CommandKind.aopp
        ProxyHeading.Font = Fonts.BoldFont
        DownloadsHeading.Font = Fonts.BoldFont
        LinksHeading.Font = Fonts.BoldFont

        UseProxyCheckBox.AddCheckedChanged(AddressOf OnUseProxyChanged)
        AddHandler ProxyHostTextBox.Validating, AddressOf OnHostValidating
        AddHandler ProxyPortTextBox.Validating, AddressOf OnPortValidating
        AddHandler DownloadFolderTextBox.Validating, AddressOf OnFolderValidating
        ErrorProvider1.SetIconAlignment(ProxyHostTextBox, ErrorIconAlignment.MiddleLeft)
        DownloadFolderTextBox.akaf(AddressOf OnBrowseFolder)
        FilenameFormatTextBox.SetCommandKind(CommandKind.aopp)


        MaxDownloadsTextBox.LeftEdge = MaxDownloadsLabel.RightEdge

        UseProxyCheckBox.Checked = AppSettings2.NetworkSettings.UseProxy
        ' With no stored proxy address the host is left blank and the port defaults to 80.
        If AppSettings2.NetworkSettings.Proxy.Address Is Nothing Then
            ProxyHostTextBox.Text = ""
            ProxyPortTextBox.Text = "80"
        Else
            ProxyHostTextBox.Text = AppSettings2.NetworkSettings.Proxy.Address.Host
            ProxyPortTextBox.Text = AppSettings2.NetworkSettings.Proxy.Address.Port.ToString
        End If
        ' The password is shown from the stored credential when one exists, otherwise both fields
        ' are blank.
        If AppSettings2.NetworkSettings.Proxy.Credentials Is Nothing Then
            ProxyUserTextBox.Text = ""
            ProxyPasswordTextBox.Text = ""
        Else
            Dim credential As NetworkCredential = AppSettings2.NetworkSettings.Proxy.Credentials
            ProxyUserTextBox.Text = credential.UserName
            ProxyPasswordTextBox.Text = credential.Password
        End If
        MaxDownloadsTextBox.Text = AppSettings2.NetworkSettings.GetMaxSimultaneousDownloads().ToString
        DownloadFolderTextBox.Text = CStr(AppSettings2.NetworkSettings.ResolveDownloadsFolder().GetRelativeTo(AppState.hrf))
        FilenameFormatTextBox.Text = AppSettings2.NetworkSettings.DownloadFilenameRules.ToString

        HookChangeHandlers()
    End Sub
    ''' <summary>
    ''' Writes every control back to NetworkSettings. Validation handlers may already have
    ''' normalised the text; Execute applies its own defaults for empty or bad input.
    ''' </summary>
    Public Overrides Sub Execute()
        AppSettings2.NetworkSettings.UseProxy = UseProxyCheckBox.Checked
        If ProxyHostTextBox.Text.Length = 0 Then
            AppSettings2.NetworkSettings.Proxy.Address = Nothing
        Else
            If ProxyPortTextBox.Text.Length = 0 Then
                ProxyPortTextBox.Text = "80"
            End If
            AppSettings2.NetworkSettings.Proxy.Address = New Uri("http://" + ProxyHostTextBox.Text + ":" + ProxyPortTextBox.Text)
        End If
        ' A blank user name removes the credentials entirely, whatever the password box holds.
        If ProxyUserTextBox.Text.Length = 0 Then
            AppSettings2.NetworkSettings.Proxy.Credentials = Nothing
        Else
            AppSettings2.NetworkSettings.Proxy.Credentials = New NetworkCredential(ProxyUserTextBox.Text, ProxyPasswordTextBox.Text)
        End If
        ' Copies the proxy settings into the live network state so they take effect without a
        ' restart.
        NetworkState.UseProxy = AppSettings2.NetworkSettings.UseProxy
        NetworkState.Proxy = AppSettings2.NetworkSettings.Proxy

        Dim i As Integer
        ' Non-numeric text falls back to 5 and zero or negative values to 1: "abc" saves 5, "0"
        ' saves 1, "8" saves 8.
        If Not Integer.TryParse(MaxDownloadsTextBox.Text, i) Then
            AppSettings2.NetworkSettings.SetMaxSimultaneousDownloads(5)
        Else
            If i <= 0 Then
                AppSettings2.NetworkSettings.SetMaxSimultaneousDownloads(1)
            Else
                AppSettings2.NetworkSettings.SetMaxSimultaneousDownloads(i)
            End If
        End If

        ' Unless the path is a reserved name, the text is resolved relative to the application
        ' base folder.
        Dim folder As New FolderPath(DownloadFolderTextBox.Text)
        If Not folder.IsReservedName() Then
            folder = FolderPath.acpw(AppState.hrf, DownloadFolderTextBox.Text)
        End If
        ' The default Downloads folder is stored as Empty rather than as a path; any other folder
        ' is stored as given.
        If folder <> FolderPath.acpw(AppState.hrf, "Downloads") Then
            AppSettings2.NetworkSettings.DownloadsFolder = folder
        Else
            AppSettings2.NetworkSettings.DownloadsFolder = FolderPath.Empty
        End If

        ' [PREFERENCES] [DOWNLOADS] FILENAME FORMAT
        ' =========================================
        _filenamePattern.Parse(FilenameFormatTextBox.Text)
        ' The parsed field is reused on each save, so a new PathPattern is built from it before
        ' storing.
        AppSettings2.NetworkSettings.DownloadFilenameRules = New PathPattern(_filenamePattern, True)

        ' [PREFERENCES] [DOWNLOADS] WEBSITES
        ' ==================================
        For i2 As Integer = 0 To 13
            ' Saved by row, so reordering done with Alt+Up or Alt+Down is kept.
            AppSettings2.NetworkSettings.CustomLinkNames(i2) = _linkNameBoxes(i2).Text
            AppSettings2.NetworkSettings.CustomLinks(i2) = _linkUrlBoxes(i2).Text
        Next i2
    End Sub
    ''' <summary>
    ''' Marks the page dirty and enables the four proxy fields only while the checkbox is ticked.
    ''' </summary>
    Private Sub OnUseProxyChanged(ByVal sender As Object, ByVal e As EventArgs)
        SetDirty(True)
        If UseProxyCheckBox.Checked Then
            ProxyHostTextBox.EnabledFlag = True
            ProxyPortTextBox.EnabledFlag = True
            ProxyUserTextBox.EnabledFlag = True
            ProxyPasswordTextBox.EnabledFlag = True
        Else
            ProxyHostTextBox.EnabledFlag = False
            ProxyPortTextBox.EnabledFlag = False
            ProxyUserTextBox.EnabledFlag = False
            ProxyPasswordTextBox.EnabledFlag = False
        End If
    End Sub
    Private Sub OnHostValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ProxyHostTextBox.Text = ProxyHostTextBox.Text.TrimEnd()
        Dim i As Integer = ProxyHostTextBox.Text.IndexOf("://")
        If i <> -1 Then ProxyHostTextBox.Text = ProxyHostTextBox.Text.Substring(i + 3)
        ValidateProxyAddress(e)
    End Sub
    Private Sub OnPortValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ProxyPortTextBox.Text = ProxyPortTextBox.Text.TrimEnd()
        ValidateProxyAddress(e)
    End Sub
    ''' <summary>
    ''' A blank host is always accepted. Otherwise host and port must form an absolute http URI; if
    ''' not, validation is cancelled so focus stays, and the error is shown beside the host box even
    ''' when the port was edited.
    ''' </summary>
    Private Sub ValidateProxyAddress(ByVal e As System.ComponentModel.CancelEventArgs)
        ErrorProvider1.SetError(ProxyHostTextBox, "")
        Dim si As Uri = Nothing
        If ProxyHostTextBox.Text.Length > 0 AndAlso Not Uri.TryCreate("http://" & ProxyHostTextBox.Text & ":" & ProxyPortTextBox.Text, UriKind.Absolute, si) Then
            e.Cancel = True
            ErrorProvider1.SetError(ProxyHostTextBox, String.Format("'{0}:{1}' is not a valid host name", ProxyHostTextBox.Text, ProxyPortTextBox.Text))
        End If
    End Sub

    ''' <summary>
    ''' An empty entry is replaced with the current resolved downloads folder. A missing folder only
    ''' shows an error and does not cancel validation, so the user can still leave the field.
    ''' </summary>
    Private Sub OnFolderValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim folder As New FolderPath(DownloadFolderTextBox.Text.TrimEnd)
        If folder.IsEmpty() Then
            folder = AppSettings2.NetworkSettings.ResolveDownloadsFolder()
            DownloadFolderTextBox.Text = CStr(folder.GetRelativeTo(AppState.hrf))
        ElseIf Not folder.IsReservedName() Then
            ' A non-reserved name is resolved against the base folder before the existence check,
            ' matching how Execute resolves it.
            folder = FolderPath.acpw(AppState.hrf, CStr(folder))
        End If
        If Not DeviceRegistry.PathExists(folder) Then
            ErrorProvider1.SetError(DownloadFolderTextBox, Localiser.GetText("Sys.msg.Fonofo", "Folder not found"))
        Else
            ErrorProvider1.SetError(DownloadFolderTextBox, "")
        End If
    End Sub
    ''' <summary>
    ''' The browser opens on the current folder, and any result other than Cancel is accepted and
    ''' shown relative to the base folder.
    ''' </summary>
    Private Sub OnBrowseFolder(ByVal sender As Object, ByVal e As EventArgs)
        Using f As New SpecialFolderBrowser
            f.SelectedFolder = AppSettings2.NetworkSettings.ResolveDownloadsFolder()
            f.Description = Localiser.GetText("Sys.msg.Stffmfd", "Select the folder for music file downloads:")
            If f.ShowDialog(Me) <> DialogResult.Cancel Then
                SetDirty(True)
                Dim folder As New FolderPath(CStr(f.SelectedFolder))
                DownloadFolderTextBox.Text = CStr(folder.GetRelativeTo(AppState.hrf))
                DownloadFolderTextBox.FocusControl()
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Alt+Up and Alt+Down swap this row's name and URL with the neighbouring row; row 0 cannot
    ''' move up and row 13 cannot move down, so i2 stays 0 and the key is left unhandled.
    ''' </summary>
    Private Sub OnLinkKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.Alt Then
            Dim i As Integer = DirectCast(DirectCast(sender, TextBoxControl).Tag, Integer)
            Dim i2 As Integer = 0
            If e.KeyCode = Keys.Up Then
                If i >= 1 Then i2 = -1
            ElseIf e.KeyCode = Keys.Down Then
                If i < 13 Then i2 = 1
            End If
            If i2 <> 0 Then
                e.Handled = True
                ' Alt+Down on row 3 saves row 3's texts, moves i to 4, copies row 4 into row 3,
                ' then puts the saved texts into row 4.
                Dim p As String = _linkNameBoxes(i).Text
                Dim cac As String = _linkUrlBoxes(i).Text
                i += i2
                _linkNameBoxes(i - i2).Text = _linkNameBoxes(i).Text
                _linkUrlBoxes(i - i2).Text = _linkUrlBoxes(i).Text
                _linkNameBoxes(i).Text = p
                _linkUrlBoxes(i).Text = cac
            End If
        End If
    End Sub
End Class
