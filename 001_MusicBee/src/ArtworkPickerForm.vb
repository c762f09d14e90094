' Lets the user choose artwork for a media file from several search sources and decide how it is
' stored. DownloadArtwork takes a source kind as its state and posts either a picture or a status
' through Program.InvokeOnUi. ShowFoundArtwork and ShowArtworkStatus then fill that source's
' picture box and size label, which are looked up in sourcesPanel by name. Clicking a source
' picture, or choosing one through the thumbnail search dialog, copies it into previewImage. The
' storage check boxes follow interlocking rules kept by their handlers, and each change ends in
' UpdateSaveButton. SaveButton_Click writes the preview data, storage flags and link path into
' _picture and raises OK.
Imports System.Threading
Imports MusicBee.Media

Friend NotInheritable Class ArtworkPickerForm

    ''' <summary>
    ''' The constructor binds this window's accept and cancel buttons to this form's buttons, and
    ''' its position places the search dialog.
    ''' </summary>
    Private ReadOnly _ownerWindow As ArtworkWindow
    ''' <summary>
    ''' While set, ShowFoundArtwork and ShowArtworkStatus ignore late search results.
    ''' </summary>
    Private _userClosing As Boolean = False
    ''' <summary>
    ''' Empty means there is no link target yet. SaveButton_Click then builds one from
    ''' sourcePathText, and the enable rules for the path box and the Save button check whether it
    ''' is empty.
    ''' </summary>
    Private _sourcePath As FilePath2
    Private _mediaFile As MediaFile
    Private _picture As PictureInfo
    Private _organisedPath As FilePath2
    Private _folderThumbAllowed As Boolean
    Private _optionFlag As Boolean
    ''' <summary>
    ''' The source that last fed the preview; it decides which underline font the search label uses.
    ''' </summary>
    Private _selectedSource As ArtworkSourceKind = ArtworkSourceKind.None
    Private ReadOnly _pendingSources As New List(Of ArtworkSourceKind)
    ''' <summary>
    ''' Tracked so that DisposeImageSearchThreads can stop any search still running.
    ''' </summary>
    Private ReadOnly _searchThreads As New List(Of Thread)
    ''' <summary>
    ''' A bold underlined font shown on the search label while its source is selected. If creating
    ''' it throws, the plain underline font is used instead.
    ''' </summary>
    Private _arialUnderline As Font

    ''' <summary>
    ''' Binding saveButton and cancelButton as the owner's AcceptButton and CancelButton makes Enter
    ''' save and Escape cancel. The embed and save-to-file boxes get MouseClick handlers for their
    ''' mutual rules, and the other boxes only re-check Save.
    ''' </summary>
    Public Sub New(owner As ArtworkWindow)
        _ownerWindow = owner
        InitializeComponent()
        Localiser.ApplyTranslations("Art", Me.Controls)
        Try
            _arialUnderline = New Font(Fonts.BoldFont, FontStyle.Bold Or FontStyle.Underline)
        Catch ex As Exception
            _arialUnderline = Fonts.UnderlineFont
        End Try
        saveButton.ApplyButtonType(ArrangeMode.Save)
        cancelButton.ApplyButtonType(ArrangeMode.Cancel)
        owner.AcceptButton = saveButton
        owner.CancelButton = cancelButton
        previewImage.AddImageDoubleClickHandler(New ImageBox.ImageDoubleClickHandler(AddressOf PreviewImage_DoubleClick))
        AddHandler embedCheck.MouseClick, AddressOf EmbedCheck_MouseClick
        AddHandler saveFileCheck.MouseClick, AddressOf SaveFileCheck_MouseClick
        saveFileCheck.AddCheckedChanged(New EventHandler(AddressOf SaveFileCheck_CheckedChanged))
        folderThumbCheck.AddCheckedChanged(New EventHandler(AddressOf FolderThumbCheck_CheckedChanged))
        linkOrganisedCheck.AddCheckedChanged(New EventHandler(AddressOf LinkOrganisedCheck_CheckedChanged))
        linkSourceCheck.AddCheckedChanged(New EventHandler(AddressOf LinkSourceCheck_CheckedChanged))
        AddHandler saveButton.Click, AddressOf SaveButton_Click
        AddHandler cancelButton.Click, AddressOf CancelButton_Click
    End Sub

    ''' <summary>
    ''' Clearing after the loop leaves the list empty whether or not each thread was still alive.
    ''' </summary>
    Private Sub DisposeImageSearchThreads()
        For Each searchThread As Thread In _searchThreads
            If searchThread.IsAlive Then
                searchThread.Abort()
            End If
        Next
        _searchThreads.Clear()
    End Sub

    ''' <summary>
    ''' Searches one source using the file's core tag entries. The source is passed again as the
    ''' progress state, so OnDownloadProgress knows which panel to update. Empty data and any
    ''' exception both end as "no match", and the inner Try also swallows a failure of that final
    ''' post.
    ''' </summary>
    Private Sub DownloadArtwork(state As Object)
        Dim source As ArtworkSourceKind = DirectCast(state, ArtworkSourceKind)
        Try
            Dim data As ByteBuffer = ArtSearchService.ArtworkSearchApi.fjv(_mediaFile.GetCoreTagEntries(), source, New ValueChangedHandler(AddressOf OnDownloadProgress), source)
            If data.Data Is Nothing Then
                Program.InvokeOnUi(New ArtworkStatusHandler(AddressOf ShowArtworkStatus), New Object() {source, Localiser.GetText("Art.msg.noma", "no match")})
            Else
                Program.InvokeOnUi(New ArtworkImageHandler(AddressOf ShowFoundArtwork), New Object() {source, New PictureInfo(PictureType.FrontCover, data)})
            End If
        Catch ex As Exception
            Try
                Program.InvokeOnUi(New ArtworkStatusHandler(AddressOf ShowArtworkStatus), New Object() {source, Localiser.GetText("Art.msg.noma", "no match")})
            Catch innerEx As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Progress arrives as a fraction: 0.425 is shown as "download... 42.5%".
    ''' </summary>
    Private Sub OnDownloadProgress(progress As Double, state As Object)
        Program.InvokeOnUi(New MethodInvoker(Sub() ShowArtworkStatus(DirectCast(state, ArtworkSourceKind), "download... " & (progress * 100.0).ToString("0.0") & "%")))
    End Sub

    ''' <summary>
    ''' Results for the Local source are ignored. NormalizeProvider maps the source to the provider
    ''' whose controls are named "&lt;provider&gt;Picture" and "&lt;provider&gt;SizeLabel", so those
    ''' control names must match the enum text. The box is enabled once it holds an image.
    ''' </summary>
    Private Sub ShowFoundArtwork(source As ArtworkSourceKind, picture As PictureInfo)
        If Not _userClosing AndAlso source <> ArtworkSourceKind.Local Then
            Dim imageSize As Size = picture.GetSize()
            Dim provider As ArtworkSourceKind = ProviderEntry.NormalizeProvider(source)
            Dim pictureBox As ImageBox = DirectCast(sourcesPanel.Controls(provider.ToString() & "Picture"), ImageBox)
            pictureBox.EnabledFlag = True
            pictureBox.SetImageSnapshot(picture)
            sourcesPanel.Controls(provider.ToString() & "SizeLabel").Text = CStr(imageSize.Width) & "x" & CStr(imageSize.Height)
        End If
    End Sub

    ''' <summary>
    ''' The status replaces the text of that source's picture box, in the same place a found image
    ''' appears.
    ''' </summary>
    Private Sub ShowArtworkStatus(source As ArtworkSourceKind, message As String)
        If Not _userClosing AndAlso source <> ArtworkSourceKind.Local Then
            Dim provider As ArtworkSourceKind = ProviderEntry.NormalizeProvider(source)
            sourcesPanel.Controls(provider.ToString() & "Picture").Text = message
        End If
    End Sub

    Private Sub PictureType_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Stores the PictureType carried by the selected item's amck into _picture's descriptor.
        _picture.Descriptor.vbd = DirectCast(DirectCast(DirectCast(sender, ComboBoxControl).aoif, EnumLabel).amck, PictureType)
    End Sub

    ''' <summary>
    ''' Enter and leave set the same font, bold underline while this source is selected and plain
    ''' underline otherwise, so only the cursor differs between them.
    ''' </summary>
    Private Sub BingArtworkLabel_MouseEnter(sender As Object, e As EventArgs)
        Dim label As TextLabel = DirectCast(sourcesPanel.Controls("BingArtworkLabel"), TextLabel)
        label.Cursor = Cursors.Hand
        label.Font = If(_selectedSource = ArtworkSourceKind.BingArtwork, _arialUnderline, Fonts.UnderlineFont)
    End Sub

    Private Sub BingArtworkLabel_MouseLeave(sender As Object, e As EventArgs)
        Dim label As TextLabel = DirectCast(sourcesPanel.Controls("BingArtworkLabel"), TextLabel)
        label.Cursor = Cursors.Default
        label.Font = If(_selectedSource = ArtworkSourceKind.BingArtwork, _arialUnderline, Fonts.UnderlineFont)
    End Sub

    ''' <summary>
    ''' Opens the thumbnail search dialog for the file's album artist and album, offset 30 pixels
    ''' from the owner window. On OK with a picture, it is converted with fab into a front-cover
    ''' PictureInfo and shown both in this source's box and in the preview, and this source becomes
    ''' selected. Finally disposes the chosen bitmap whether or not the conversion worked.
    ''' </summary>
    Private Sub BingArtworkLabel_Click(sender As Object, e As EventArgs)
        Using dialog As New PictureSearchDialog(New Point(_ownerWindow.Left + 30, _ownerWindow.Top + 30), _mediaFile.GetTagValue(TagCode.AlbumArtist), _mediaFile.GetTagValue(TagCode.Album))
            If dialog.ShowDialog(Me) = DialogResult.OK AndAlso dialog.ChosenImage IsNot Nothing Then
                Try
                    Dim picture As New PictureInfo(PictureType.FrontCover, ImageLoader.fab(dialog.ChosenImage))
                    DirectCast(sourcesPanel.Controls("BingArtworkPicture"), ImageBox).SetImageSnapshot(picture)
                    DirectCast(sourcesPanel.Controls("BingArtworkSizeLabel"), TextLabel).Text = CStr(dialog.ChosenImage.Width) & "x" & CStr(dialog.ChosenImage.Height)
                    If _selectedSource <> ArtworkSourceKind.BingArtwork Then
                        SelectSource(ArtworkSourceKind.BingArtwork)
                    End If
                    previewImage.SetImageSnapshot(picture)
                    UpdateSaveButton()
                Catch ex As Exception
                    MessageDialog.ShowError("Not a valid image file")
                Finally
                    dialog.ChosenImage.Dispose()
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Each source picture box carries its source kind in Tag. Save is re-evaluated because the
    ''' preview may have just gained an image.
    ''' </summary>
    Private Sub SourcePicture_Click(sender As Object, e As EventArgs)
        Dim picture As ImageBox = DirectCast(sender, ImageBox)
        SelectSource(DirectCast(picture.Tag, ArtworkSourceKind))
        previewImage.SetImageSnapshot(picture.CreateSnapshot())
        UpdateSaveButton()
    End Sub

    ''' <summary>
    ''' Fills the viewer's data through ByRef arguments. A tagged box prefixes the title with its
    ''' source name, so a box tagged Local shows "Local: " before the artist and title.
    ''' </summary>
    Private Sub PreviewImage_DoubleClick(sender As Object, ByRef picture As PictureInfo, ByRef title As String)
        Dim image As ImageBox = DirectCast(sender, ImageBox)
        picture = image.CreateSnapshot()
        title = _mediaFile.GetTagValue(TagCode.ArtistAndTitle)
        If image.Tag IsNot Nothing Then
            title = DirectCast(image.Tag, ArtworkSourceKind).ToString() & ": " & title
        End If
    End Sub

    Private Sub EmbedCheck_MouseClick(sender As Object, e As MouseEventArgs)
        ' When the file has a path and its device reports it write-protected (IsInLibrary asks
        ' the device), embedding is refused, the box is cleared again and save-to-file is checked.
        If Not _mediaFile.Path.IsEmpty() AndAlso _mediaFile.IsInLibrary() Then
            embedCheck.Checked = False
            saveFileCheck.Checked = True
            MessageDialog.ShowInformation(Localiser.GetText("Art.msg.Ttfcbwt(tf", "The target file cannot be written to (check the file read-only, system settings)"))
            Return
        End If
        ' At least one storage option stays on: clearing embed turns save-to-file on.
        If Not embedCheck.Checked Then
            saveFileCheck.Checked = True
        End If
        UpdateSaveButton()
    End Sub

    Private Sub SaveFileCheck_MouseClick(sender As Object, e As MouseEventArgs)
        ' This is the mirror rule. Clearing save-to-file turns embed on, or re-checks save-to-file
        ' when embed is disabled.
        If Not saveFileCheck.Checked Then
            If Not embedCheck.EnabledFlag Then
                saveFileCheck.Checked = True
            Else
                embedCheck.Checked = True
            End If
            UpdateSaveButton()
        End If
    End Sub

    Private Sub SaveFileCheck_CheckedChanged(sender As Object, e As EventArgs)
        ' For a stream path only link-to-source applies. For a file, the folder thumbnail option
        ' follows _folderThumbAllowed, and the path box is editable only while no source path is
        ' known. Turning save-to-file off disables all its sub-options.
        If saveFileCheck.Checked Then
            If _mediaFile.Path.GetPathKind() = FileKind2.Stream Then
                folderThumbCheck.EnabledFlag = False
                linkOrganisedCheck.EnabledFlag = False
                linkSourceCheck.EnabledFlag = True
            Else
                folderThumbCheck.EnabledFlag = _folderThumbAllowed
                linkOrganisedCheck.EnabledFlag = True
                linkSourceCheck.EnabledFlag = True
                sourcePathText.EnabledFlag = _sourcePath.IsEmpty()
            End If
        Else
            folderThumbCheck.EnabledFlag = False
            linkOrganisedCheck.EnabledFlag = False
            linkSourceCheck.EnabledFlag = False
            sourcePathText.EnabledFlag = False
        End If
        UpdateSaveButton()
    End Sub

    Private Sub FolderThumbCheck_CheckedChanged(sender As Object, e As EventArgs)
        UpdateSaveButton()
    End Sub

    Private Sub LinkOrganisedCheck_CheckedChanged(sender As Object, e As EventArgs)
        UpdateSaveButton()
        ' The two link options exclude each other, so checking one clears the other.
        If linkOrganisedCheck.Checked Then
            linkSourceCheck.Checked = False
        End If
        organisedPathText.EnabledFlag = linkOrganisedCheck.Checked
    End Sub

    Private Sub LinkSourceCheck_CheckedChanged(sender As Object, e As EventArgs)
        UpdateSaveButton()
        If linkSourceCheck.Checked Then
            linkOrganisedCheck.Checked = False
        End If
        ' While no source path exists, the path box stays editable so a name can be typed; once a
        ' path is known, it follows the check box.
        If _sourcePath.IsEmpty() Then
            sourcePathText.EnabledFlag = True
        Else
            sourcePathText.EnabledFlag = linkSourceCheck.Checked
        End If
    End Sub

    Private Sub SourcePathText_TextChanged(sender As Object, e As EventArgs)
        UpdateSaveButton()
    End Sub

    ''' <summary>
    ''' Starts in the media file's folder. The chosen name only fills sourcePathText, and nothing is
    ''' written until Save.
    ''' </summary>
    Private Sub BrowseButton_Click(sender As Object, e As EventArgs)
        Using dialog As New SaveFileDialog()
            dialog.InitialDirectory = CStr(_mediaFile.Path.GetDirectory())
            dialog.DefaultExt = ".jpg"
            dialog.Filter = "All image files|*.bmp;*.gif;*.jpg;*.jpeg;*.jpe;*.jfif;*.jif;*.png"
            dialog.OverwritePrompt = True
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                sourcePathText.Text = dialog.FileName
                UpdateSaveButton()
            End If
        End Using
    End Sub

    Private Sub UpdateSaveButton()
        If previewImage.CreateSnapshot() Is Nothing Then
            saveButton.EnabledFlag = False
            Return
        End If
        ' AndAlso binds tighter than OrElse. Save therefore needs embed, or save-to-file with a
        ' folder thumbnail, an organised link, or a source link that has a known _sourcePath or
        ' typed text. Example: save-to-file plus link-to-source with an empty box and no
        ' _sourcePath leaves Save disabled.
        saveButton.EnabledFlag = embedCheck.Checked OrElse saveFileCheck.Checked AndAlso (folderThumbCheck.Checked OrElse linkOrganisedCheck.Checked OrElse linkSourceCheck.Checked AndAlso (Not _sourcePath.IsEmpty() OrElse sourcePathText.Text.Length > 0))
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As EventArgs)
        ' The vbe flags and the vbm path are reset first, so each save rebuilds them from the
        ' current boxes. Embed sets EmbedInFile, and the save-to-file options OR in FolderThumb
        ' and one link kind, with the organised link winning in the ElseIf.
        _picture.Data = previewImage.CreateSnapshot().Data
        _picture.Descriptor.vbe = ArtworkSource2.None
        _picture.Descriptor.vbm(FilePath2.Empty)
        If embedCheck.Checked Then
            _picture.Descriptor.vbe = ArtworkSource2.EmbedInFile
        End If
        If saveFileCheck.Checked Then
            If folderThumbCheck.Checked Then
                _picture.Descriptor.vbe = _picture.Descriptor.vbe Or ArtworkSource2.FolderThumb
            End If
            If linkOrganisedCheck.Checked Then
                _picture.Descriptor.vbe = _picture.Descriptor.vbe Or ArtworkSource2.LinkToOrganisedCopy
                _picture.Descriptor.vbm(_organisedPath)
            ElseIf linkSourceCheck.Checked Then
                ' Typed text becomes the source path. A value that is not a valid path is resolved
                ' as a file name in the media file's folder, and a missing extension becomes .jpg,
                ' so "cover" ends up as cover.jpg there. The data is written there with ezw, and
                ' _picture.Data is then reloaded from that path with fab.
                If _sourcePath.IsEmpty() Then
                    _sourcePath = New FilePath2(sourcePathText.Text)
                    If Not _sourcePath.IsValidPath() Then
                        _sourcePath = TempFiles.ResolveFile(_mediaFile.Path.GetDirectory(), _sourcePath.GetFileName())
                    End If
                    If _sourcePath.GetExtension().Length = 0 Then
                        _sourcePath.SetExtension(".jpg")
                    End If
                    ImageLoader.ezw(_picture.Data, _sourcePath)
                    _picture.Data = ImageLoader.fab(_sourcePath)
                End If
                _picture.Descriptor.vbe = _picture.Descriptor.vbe Or ArtworkSource2.LinkToSource
                _picture.Descriptor.vbm(_sourcePath)
            End If
        End If
        ' The don't-ask-again choice only counts while its box is enabled.
        If dontAskAgainCheck.GetEnabled() AndAlso dontAskAgainCheck.Checked Then
            Settings.Confirmations.PromptForPictureSaveOptions = False
        End If
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

#Region "delegates"
    ''' <summary>
    ''' Used to post search results to the UI thread through Program.InvokeOnUi with the arguments
    ''' in an object array.
    ''' </summary>
    Private Delegate Sub ArtworkStatusHandler(source As ArtworkSourceKind, message As String)
    Private Delegate Sub ArtworkImageHandler(source As ArtworkSourceKind, picture As PictureInfo)
#End Region
End Class
