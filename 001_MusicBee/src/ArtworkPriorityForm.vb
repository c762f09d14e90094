' A dialog built on ItemOrderDialog that lets the user order and check artwork sources, set up to
' three custom folders and folder options, and save them into TagSettings.ArtworkSettings.
' Button_Clicked saves with SaveItemOrder(True), locks the inputs and starts LinkAllArtwork on a
' background thread. That worker relinks artwork for every library track and reports each index to
' ReportProgress. All of its UI work goes through Program.InvokeOnUi. On success the dialog closes
' with OK; on failure the inputs are unlocked again. trackCount and trackCountText are set by the
' worker before linking begins, and ReportProgress then reads them.
Imports System.Threading
Imports MusicBee.Media

Friend NotInheritable Class ArtworkPriorityForm
    Inherits ItemOrderDialog

    Private trackCount As Integer
    Private trackCountText As String
    Private plugin_image_thread As Thread
    Private ReadOnly captionLabel As TextLabel
    Private ReadOnly primaryFolderButton As AttachedButton
    Private ReadOnly scanFoldersCheck As CheckBoxControl2
    Private ReadOnly folderBoxes As TextBoxControl()
    Private ReadOnly preferFolderCheck As CheckBoxControl2
    Private ReadOnly progressLabel As TextLabel
    Private ReadOnly linkButton As MessageButton
    Private ReadOnly progressFormat As String

    ''' <summary>
    ''' If the linking thread is still alive, it is aborted before the base disposal runs.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        'if running - try closing the thread
        If plugin_image_thread IsNot Nothing AndAlso plugin_image_thread.IsAlive Then plugin_image_thread.Abort()

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Paint handler that numbers the folder rows. It draws "1." beside the primary folder button
    ''' and "2." to "4." beside the three folder boxes. The x position is the item list's left edge
    ''' plus a scaled 4, and each y is the control's top plus a scaled 2 plus 1.
    ''' </summary>
    Private Sub DrawPriorityNumbers(ByVal sender As Object, ByVal e As PaintEventArgs)

        Dim l As Integer = ItemList.LeftEdge + DisplayScale.ScaleTable(4)

        TextRenderer.DrawText(e.Graphics, "1.", Fonts.BaseFont, New Point(l, primaryFolderButton.TopEdge + DisplayScale.ScaleTable(2) + 1), BarImageRenderer.Shell.xtk.RenderHelper.gyt)

        ' i runs from 0 to 2, which gives the labels "2.", "3." and "4.". Each folder box is cast
        ' to ScrollHost to read its TopEdge.
        For i As Integer = 0 To 2
            TextRenderer.DrawText(e.Graphics, CStr(i + 2) & ".", Fonts.BaseFont, New Point(l, DirectCast(folderBoxes(i), ScrollHost).TopEdge + DisplayScale.ScaleTable(2) + 1), BarImageRenderer.Shell.xtk.RenderHelper.gyt)
        Next

    End Sub

    ''' <summary>
    ''' Setting e.Cancel keeps the focus in the box until the text is fixed. Backslash and colon are
    ''' not in the list, so full drive paths pass.
    ''' </summary>
    Private Sub FolderBox_Validating(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs)
        If DirectCast(sender, TextBoxControl).Text.IndexOfAny(New Char() {"*"c, "?"c, "|"c, "/"c, "<"c, ">"c}) <> -1 Then
            e.Cancel = True
            MessageDialog.ShowError(Localiser.GetText("Art.msg.invchars", "'*', '?', '|', '/', '<', '>' are invalid characters in a folder name."))
        End If
    End Sub

    ''' <summary>
    ''' Nothing is locked and no thread starts unless the save passes its filter-order checks. With
    ''' applyNow True, SaveItemOrder skips its own cache clear and track refresh, because
    ''' LinkAllArtwork does both once linking ends.
    ''' </summary>
    Private Sub Button_Clicked(sender As Object, e As EventArgs)
        If SaveItemOrder(True) Then
            NameBox.EnabledFlag = False
            ItemList.EnabledFlag = False
            xml.Enabled = False
            scanFoldersCheck.EnabledFlag = False

            For index As Integer = 0 To 2
                folderBoxes(index).EnabledFlag = False
            Next

            TitleLabel.EnabledFlag = False
            progressLabel.SetEnabled(True)
            progressLabel.BringForward()
            linkButton.SetEnabled(False)

            Cursor = Cursors.WaitCursor

            ' IsBackground means the thread does not keep the process alive if the application
            ' exits during linking.
            plugin_image_thread = New Thread(AddressOf LinkAllArtwork)

            With plugin_image_thread
                .IsBackground = True
                .Start()
            End With

        End If
    End Sub

    ''' <summary>
    ''' Links the artwork for all tracks in the library, reporting progress as it goes
    ''' </summary>
    Private Sub LinkAllArtwork()

        Try

            Dim arr() As MediaFile = TrackLibrary.GetAllTracks()
            ' The count is taken before linking so that ReportProgress can spot the last index.
            ' The text is formatted once with group separators, so 12345 tracks show as "12,345".
            trackCount = arr.Length
            trackCountText = trackCount.ToString("#,##0")

            ArtworkService2.LinkArtworkForAll(arr, True, New ArtworkService2.ProgressHandler(AddressOf ReportProgress))
            ' The thumbnail cache is cleared only after every track has been linked.
            ArtworkService2.ArtworkFileCache.ClearThumbnailCache(False)

            ' The refresh, the OK result and Close all run on the UI thread, because this code
            ' runs on the worker thread.
            Program.InvokeOnUi(New MethodInvoker(Sub()
                                                     Program.UpdateTracks(Nothing, TagCode.Artwork, False)
                                                     DialogResult = System.Windows.Forms.DialogResult.OK
                                                     Close()
                                                 End Sub))

        Catch ex As Exception
            ' A failure is logged, and the dialog inputs are then re-enabled.
            ErrorLog.ShowStartupError(ex, Nothing)
            Program.InvokeOnUi(New MethodInvoker(Sub()
                                                     ' The form may already be closed and disposed by the
                                                     ' time this delegate runs, so it stops here and
                                                     ' touches no controls.
                                                     If IsDisposed Then Return
                                                     NameBox.EnabledFlag = True
                                                     ItemList.EnabledFlag = True
                                                     xml.Enabled = True
                                                     scanFoldersCheck.EnabledFlag = True
                                                     For index As Integer = 0 To 2
                                                         folderBoxes(index).EnabledFlag = True
                                                     Next
                                                     TitleLabel.EnabledFlag = True
                                                     linkButton.SetEnabled(True)
                                                     Cursor = Cursors.Default
                                                 End Sub))
        End Try

    End Sub

    Private Sub ReportProgress(ByVal theIndex As Integer)
        ' Throttles UI updates to every 20th index and the final one. With trackCount = 45,
        ' updates fire at indexes 0, 20, 40 and 44, and the label reads 1, 21, 41 and 45 of "45".
        If theIndex Mod 20 = 0 OrElse theIndex >= trackCount - 1 Then
            Program.InvokeOnUi(New MethodInvoker(Sub()
                                                     progressLabel.Text = String.Format(progressFormat, (theIndex + 1).ToString("#,##0"), trackCountText)
                                                 End Sub))
        End If
    End Sub

    Protected Overrides Sub ValidateItemCheck(ByVal e As ItemCheckEventArgs)
        ' Refuses to uncheck the item whose text matches the localised "Embedded" label, ignoring
        ' case, by restoring its current value. Checking the item is never blocked.
        If e.CurrentValue = CheckState.Checked AndAlso e.NewValue = CheckState.Unchecked AndAlso String.Compare(ItemList.alng(e.Index).ToString(), Localiser.GetText("Art.msg.embinfile", "Embedded"), StringComparison.OrdinalIgnoreCase) = 0 Then
            e.NewValue = e.CurrentValue
            MessageDialog.ShowError(Localiser.GetText("Art.msg.Eacobs", "Embedded artwork cannot be disabled"))
        End If
    End Sub

    Protected Overrides Function SaveItemOrder(ByVal applyNow As Boolean) As Boolean
        ' The folder and prefer-folder settings below are written before the filter checks. They
        ' are therefore stored even when this method later returns False.
        MyBase.SaveItemOrder(applyNow)

        Dim filters As List(Of String)
        Dim embeddedIndex As Integer
        Dim changed As Boolean = False
        Dim folders As New List(Of FolderPath)

        For index As Integer = 0 To 2
            ' Trailing spaces are trimmed and blank boxes are skipped. If all three boxes are
            ' blank, CustomFolders is set to Nothing rather than to an empty array.
            Dim folder As String = folderBoxes(index).Text.TrimEnd()
            If folder.Length > 0 Then
                folders.Add(New FolderPath(folder))
            End If
        Next

        If folders.Count = 0 Then
            TagSettings.ArtworkSettings.CustomFolders = Nothing
        Else
            TagSettings.ArtworkSettings.CustomFolders = folders.ToArray()
        End If

        TagSettings.ArtworkSettings.ScanFolders = scanFoldersCheck.Checked

        ' changed is set only by a change to PreferFolder or by a checked filter that is not in
        ' the current scan filter.
        If TagSettings.ArtworkSettings.PreferFolder <> preferFolderCheck.Checked Then
            changed = True
            TagSettings.ArtworkSettings.PreferFolder = preferFolderCheck.Checked
        End If

        filters = New List(Of String)

        For index As Integer = 0 To Items.Length - 1
            ' Only checked items become filters, and they keep their list order, which is the
            ' priority order.
            If Items(index).pyv Then
                Dim filter As String = Items(index).pyw.ToString()
                filters.Add(filter)
                If Not TextUtilities.ContainsWithin(TagSettings.ArtworkSettings.GetScanFilter(), filter, Integer.MaxValue) Then
                    changed = True
                End If
            End If
        Next

        Dim embeddedText As String = Localiser.GetText("Art.msg.embinfile", "Embedded")
        embeddedIndex = filters.IndexOf(embeddedText)

        ' Embedded must be checked and must be first or last. For example, [A, Embedded, B] gives
        ' index 1 with count 3; 1 > 0 and 1 < 2, so it is rejected.
        If embeddedIndex = -1 OrElse (embeddedIndex > 0 AndAlso embeddedIndex < filters.Count - 1) Then
            MessageDialog.ShowError(Localiser.GetText("Art.msg.Eacobsaf", "Embedded artwork can only be set as the highest or lowest priority"))
            Return False
        End If

        Dim wildcardIndex As Integer = filters.IndexOf("*.*")
        If wildcardIndex >= 0 Then
            ' The wildcard must be last, or second last when Embedded is last. For [A, *.*,
            ' Embedded], the limit is 3 − 2 = 1 and the wildcard is at 1, so it passes. For [*.*,
            ' A, Embedded], 0 < 1, so it is rejected.
            If wildcardIndex < filters.Count - If(embeddedIndex = 0, 1, 2) Then
                MessageDialog.ShowError(Localiser.GetText("Art.msg.Eacobswc", "A wildcard (*.*) filter needs to be set to the lowest priority"))
                Return False
            End If
        End If

        TagSettings.ArtworkSettings.SetScanFilter(filters.ToArray())

        ' When applyNow is False, changes take effect at once. When it is True, the caller's
        ' relink does this work instead.
        If changed AndAlso Not applyNow Then
            Cursor = Cursors.WaitCursor
            ArtworkService2.ArtworkFileCache.ClearThumbnailCache(False)
            Program.UpdateTracks(Nothing, TagCode.Artwork, False)
        End If

        Return True
    End Function
End Class
