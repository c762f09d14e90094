' Puts artwork onto media files and decides where each picture is stored. SaveArtwork copies each
' consolidated file, inserts or replaces the picture and records its properties, then passes the
' whole batch to FileManager.SaveFiles under one undo batch id. Every GetSaveArtworkToInformation
' overload and SetSaveArtworkToInformation ends in one private method. That method sets the
' picture's Locations flags and LinkedFileUrl from device sync settings, global artwork settings
' and the file's other pictures, and can show a confirmation dialog. The other methods re-encode
' picture data for a target file type, decide whether an unlinked picture file should be deleted,
' and pass provider lists to MetadataHelper.
Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms

Namespace Media
    Friend Class ArtworkHelper

#Region "Save"

        ''' <summary>
        ''' Returns without doing anything when files or picture is Nothing. A pictureIndex at or
        ''' beyond a file's picture count appends; a lower one replaces. For example, with 2
        ''' existing pictures and pictureIndex 5 the picture lands at index 2 and Artwork.Update(2,
        ''' ...) is called. Every file shares one undo batch id, so the whole change undoes as one
        ''' step.
        ''' </summary>
        Public Shared Sub SaveArtwork(ByVal files As List(Of MediaFile), ByVal picture As Picture, Optional ByVal pictureIndex As Integer = 0, Optional ByVal backgroundSave As Boolean = True, Optional ByVal promptFailure As Boolean = False)
            If files Is Nothing OrElse picture Is Nothing Then Return
            Dim consolidatedFiles As List(Of MediaFile) = FileHelper.GetConsolidatedFiles(files)
            Dim batchId As Integer = TagUndoManager.GetNextBatchId(Localisation.GetTranslation(TagCode.Artwork, "Artwork"))
            Dim fileCount As Integer = consolidatedFiles.Count
            Dim saveFileInfos As New List(Of FileSaveInformation)(fileCount)
            For fileIndex As Integer = 0 To fileCount - 1
                ' Changes are made to the result of Clone and not to the consolidated list entry,
                ' and the clone is what goes into the save batch.
                Dim file As MediaFile = consolidatedFiles(fileIndex).Clone
                Dim toPictures As List(Of Picture) = file.GetPictures
                ' Checks the pictures as they were before the replacement. Replacing an embedded
                ' picture with a non-embedded one must still rewrite the file so that the old
                ' embedded image is removed.
                Dim embedArtwork As Boolean = False
                For existingPictureIndex As Integer = 0 To toPictures.Count - 1
                    If toPictures(existingPictureIndex).Properties.EmbedInFile Then
                        embedArtwork = True
                        Exit For
                    End If
                Next
                Dim saveFileInfo As New FileSaveInformation(file, toPictures, batchId, promptFailure)
                Dim targetIndex As Integer = pictureIndex
                If pictureIndex >= toPictures.Count Then
                    targetIndex = toPictures.Count
                    toPictures.Add(picture)
                Else
                    toPictures(pictureIndex) = picture
                End If
                ' The file is rewritten if the new picture is embedded or any earlier picture was,
                ' except for radio stations, which are never rewritten.
                Dim updateFile As Boolean = (picture.Properties.EmbedInFile OrElse embedArtwork) AndAlso Not file.IsRadioStation
                ' Index 0 is the primary picture and goes through SetPrimaryPicture; any other
                ' slot is updated by its index.
                If targetIndex = 0 Then
                    file.Artwork.SetPrimaryPicture(picture.Properties)
                Else
                    file.Artwork.Update(targetIndex, picture.Properties)
                End If
                saveFileInfo.DisableFileUpdate = Not updateFile
                saveFileInfos.Add(saveFileInfo)
                ' Only a change to the primary picture clears the file's cached thumbnail.
                If targetIndex = 0 Then AlbumArtworkManager.ThumbCache.DeletePicture(file, False)
            Next
            ' The save runs once after the loop so the whole batch is handled together, in the
            ' background unless backgroundSave is False.
            FileManager.SaveFiles(saveFileInfos, backgroundSave)
        End Sub

        ''' <summary>
        ''' Creates the artist picture folder if it is missing. It proposes a name based on the
        ''' current track's search artist and writes the bitmap as JPEG to the path the user
        ''' chooses. If the dialog does not return OK, it returns Url.Empty.
        ''' </summary>
        Public Shared Function SaveArtistPicture(ByVal title As String, ByVal image As System.Drawing.Bitmap) As Url
            If Not StorageManager.FolderExists(Settings.TaggingSettings.Artwork.ArtistPicturesLocation) Then StorageManager.CreateFolder(Settings.TaggingSettings.Artwork.ArtistPicturesLocation)
            Dim file As String = FileLocation.GetLocalFilename(Player.CurrentMedia.GetSearchArtist)
            Using saveFileDialog As New SaveFileDialog
                saveFileDialog.Title = title
                saveFileDialog.OverwritePrompt = True
                saveFileDialog.InitialDirectory = CStr(Settings.TaggingSettings.Artwork.ArtistPicturesLocation)
                saveFileDialog.DefaultExt = ".jpg"
                saveFileDialog.Filter = "Picture Files (*.jpg,*.jpeg)|*.jpg;*.jpeg"
                saveFileDialog.FilterIndex = 0
                saveFileDialog.FileName = CStr(FileLocation.BuildUrl(Settings.TaggingSettings.Artwork.ArtistPicturesLocation, file & ".jpg"))
                If saveFileDialog.ShowDialog(MusicBeeApplication.ActiveWindow) = DialogResult.OK Then
                    ' FileMode.Create truncates an existing file; the dialog has already asked
                    ' about overwriting. FileShare.None blocks other access while writing, and the
                    ' buffer is 64 KB.
                    Using f As FileStream = Win32.NativeIO.File.OpenWriteStream(CType(saveFileDialog.FileName, Url), FileMode.Create, FileAccess.Write, FileShare.None, 65536, False)
                        image.Save(f, ImageFormat.Jpeg)
                    End Using
                    Return CType(saveFileDialog.FileName, Url)
                End If
            End Using
            Return Url.Empty
        End Function

        ''' <summary>
        ''' Builds the organised path in the track's folder from the naming rules and the picture's
        ''' default extension. If the final extension is .png, .jpg or .jpeg and the picture's
        ''' encoding differs, picture.Data is replaced with re-encoded data. Any other extension
        ''' leaves the data as it is.
        ''' </summary>
        Public Shared Function GetOrganisedPicture(ByVal file As MediaFile, ByVal picture As Picture, ByVal namingRules As FileNamingConvention) As Url
            Dim pictureUrl As Url = FileHelper.GetPictureFilename(namingRules.GetFormatedUrl(file.Url.FolderPath, file, picture.GetDefaultFileExtension, -1))
            Select Case pictureUrl.FilenameExtension.ToLower
                Case ".png"
                    If picture.Encoding <> ImageEncoding.Png Then
                        picture.Data = ImagingHelper.GetImageData(picture.Data, ImageFormat.Png, New System.Drawing.Size)
                    End If
                Case ".jpg", ".jpeg"
                    If picture.Encoding <> ImageEncoding.Jpeg Then
                        picture.Data = ImagingHelper.GetImageData(picture.Data, ImageFormat.Jpeg, New System.Drawing.Size)
                    End If
            End Select
            Return pictureUrl
        End Function

        ''' <summary>
        ''' The folder thumbnail is always JPEG, so data in any other encoding is replaced with a
        ''' JPEG re-encoding on the passed picture.
        ''' </summary>
        Public Shared Function GetFolderThumbPicture(ByVal file As MediaFile, ByVal picture As Picture) As Url
            Dim thumbUrl As Url = FileLocation.GetFolderThumbUrl(file)
            If picture.Encoding <> ImageEncoding.Jpeg Then picture.Data = ImagingHelper.GetImageData(picture.Data, ImageFormat.Jpeg, New System.Drawing.Size)
            Return thumbUrl
        End Function

        ''' <summary>
        ''' Builds the picture for slot 0 from sourceArtwork's image data. It returns Nothing when
        ''' sourceArtwork is Nothing or the user cancels the dialog.
        ''' </summary>
        Public Shared Function GetPrimaryPictureSaveToInformation(ByVal owner As Control, ByVal file As MediaFile, ByVal sourceArtwork As ArtworkInformation, ByVal sourcePictureUrl As Url, Optional ByVal showPrompt As TriState = TriState.UseDefault) As Picture
            If sourceArtwork Is Nothing Then Return Nothing
            Dim picture As Picture
            Dim pictureIndex As Integer
            If file.Artwork.Count = 0 Then
                picture = New Picture(PictureCategory.AlbumCover, sourceArtwork.ImageData)
                pictureIndex = -1
                ' For a file with no artwork, a silent pass first assigns default locations. The
                ' prompting call that follows uses index -1 again, so it also runs the new-picture
                ' branch.
                SetSaveArtworkToInformation(file, picture)
            Else
                ' An existing primary picture keeps its properties. Its link is redirected to the
                ' new source only when it already links to a source.
                picture = New Picture(file.Artwork(0), sourceArtwork.ImageData)
                pictureIndex = 0
                If Not sourcePictureUrl.IsEmpty AndAlso (picture.Properties.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource Then picture.Properties.LinkedFileUrl = sourcePictureUrl
            End If
            If GetSaveArtworkToInformation(owner, file, picture, sourcePictureUrl, pictureIndex, showPrompt, sourceArtwork) Then Return picture
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps pictureIndex to -1 when the file has no artwork, so the new-picture defaults are
        ''' used whatever index the caller passed.
        ''' </summary>
        Public Shared Function GetSaveArtworkToInformation(ByVal owner As Control, ByVal file As MediaFile, ByVal picture As Picture, ByVal sourcePictureUrl As Url, ByVal sourceArtwork As ArtworkInformation, ByVal pictureIndex As Integer) As Boolean
            Return GetSaveArtworkToInformation(owner, file, picture, sourcePictureUrl, If(file.Artwork.Count = 0, -1, pictureIndex), TriState.UseDefault, sourceArtwork)
        End Function

        Public Shared Function GetSaveArtworkToInformation(ByVal owner As Control, ByVal file As MediaFile, ByVal picture As Picture, ByVal sourcePictureUrl As Url, ByVal pictureIndex As Integer, ByVal sourceArtwork As ArtworkInformation) As Boolean
            Return GetSaveArtworkToInformation(owner, file, picture, sourcePictureUrl, pictureIndex, TriState.UseDefault, sourceArtwork)
        End Function

        ''' <summary>
        ''' TriState.False means the dialog is never shown, so the Nothing owner is never used, and
        ''' the result is always True.
        ''' </summary>
        Public Shared Function SetSaveArtworkToInformation(ByVal file As MediaFile, ByVal picture As Picture) As Boolean
            Return GetSaveArtworkToInformation(Nothing, file, picture, Url.Empty, -1, TriState.False, Nothing)
        End Function

        ''' <summary>
        ''' The file's other pictures are scanned, naming rules are chosen and the organised path is
        ''' computed. Locations are then set by the new-picture or existing-picture branch, and a
        ''' dialog may be shown. LinkedFileUrl is set last from the final Locations. It returns
        ''' False only when the dialog is cancelled.
        ''' </summary>
        Private Shared Function GetSaveArtworkToInformation(ByVal owner As Control, ByVal file As MediaFile, ByVal picture As Picture, ByVal sourcePictureUrl As Url, ByVal pictureIndex As Integer, ByVal showPrompt As TriState, ByVal sourceArtwork As ArtworkInformation) As Boolean
            Dim hasLinkToOrganisedCopy As Boolean = False
            Dim hasFolderThumb As Boolean = False
            For i As Integer = 0 To file.Artwork.Count - 1
                Dim pictureInfo As PictureInformation = file.Artwork(i)
                ' The slot being replaced is skipped, so its own folder thumb or organised copy
                ' does not count as another picture's and block reuse.
                If i = pictureIndex Then Continue For
                If (pictureInfo.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then hasFolderThumb = True
                If (pictureInfo.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then hasLinkToOrganisedCopy = True
            Next
            ' With no source URL given, the picture's own link is used when it is flagged as
            ' linking to its source.
            If sourcePictureUrl.IsEmpty AndAlso (picture.Properties.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource Then sourcePictureUrl = picture.Properties.LinkedFileUrl
            Dim namingRules As FileNamingConvention
            ' Device-specific naming rules apply only to a non-empty URL on a removable device
            ' that has sync settings; every other case uses the global rules.
            If file.Url.IsEmpty OrElse Not file.Storage.IsRemoveableDevice OrElse file.Storage.SyncSettings Is Nothing Then
                namingRules = Settings.TaggingSettings.Artwork.NamingRules
            Else
                namingRules = file.Storage.SyncSettings.ArtworkNamingRules
            End If
            Dim organisedPictureUrl As Url
            ' When tags and artwork live in the storage's database, the storage root path stands
            ' in for the organised path instead of a per-track file name.
            If file.Storage.IsFileTagsAndArtworkInDatabase Then
                organisedPictureUrl = CType(file.Storage.RootFolderPath, Url)
            Else
                organisedPictureUrl = FileHelper.GetPictureFilename(namingRules.GetFormatedUrl(file.Url.FolderPath, file, picture.GetDefaultFileExtension, -1))
            End If
            ' A folder thumb is possible only for local files, and only when no other picture of
            ' this file already is one.
            Dim canHaveFolderThumb As Boolean = file.Url.Scheme = UrlScheme.File AndAlso Not hasFolderThumb
            ' And binds tighter than OrElse, so a single existing picture with no locations at all
            ' is treated the same as a new picture (index -1).
            If pictureIndex = -1 OrElse file.Artwork.Count = 1 AndAlso file.Artwork(0).Locations = PictureLocations.None Then
                ' Web tracks can only link to their source or have no location.
                If file.Url.Scheme = UrlScheme.Web Then
                    If sourcePictureUrl.IsEmpty Then
                        picture.Properties.Locations = PictureLocations.None
                    Else
                        picture.Properties.Locations = PictureLocations.LinkToSource
                    End If
                ElseIf Not file.Url.IsEmpty AndAlso file.Storage.IsRemoveableDevice AndAlso file.Storage.SyncSettings IsNot Nothing Then
                    Select Case file.Storage.SyncSettings.ArtworkLocation
                        Case PictureLocations.EmbedInFile
                            picture.Properties.Locations = PictureLocations.EmbedInFile
                        Case PictureLocations.FolderThumb
                            If canHaveFolderThumb Then
                                picture.Properties.Locations = PictureLocations.FolderThumb
                            Else
                                picture.Properties.Locations = PictureLocations.None
                            End If
                        Case PictureLocations.LinkToOrganisedCopy
                            If hasLinkToOrganisedCopy Then
                                ' file has a linked copy already, so do not save organised copy
                                organisedPictureUrl = Url.Empty
                                picture.Properties.Locations = PictureLocations.LinkToSource
                            Else
                                picture.Properties.Locations = PictureLocations.LinkToOrganisedCopy
                            End If
                        Case Else
                            picture.Properties.Locations = PictureLocations.None
                    End Select
                    ' Only USB drives keep the source URL. On other devices a LinkToSource result
                    ' (from the organised-copy case) loses its flag in the final step, because the
                    ' source is now empty.
                    If file.Storage.PortableDeviceType <> PortableDeviceType.UsbDrive Then sourcePictureUrl = Url.Empty
                Else
                    ' Local or other storage: starts from the global default locations and adjusts
                    ' them.
                    picture.Properties.Locations = Settings.TaggingSettings.Artwork.AlbumPictureLocations
                    If canHaveFolderThumb Then
                        ' Example: a source ending in "\folder.jpg" on a local track with no
                        ' existing thumb gets FolderThumb and loses LinkToSource, because the
                        ' source already is the folder thumb.
                        If Not sourcePictureUrl.IsEmpty AndAlso sourcePictureUrl.Location.EndsWith("\folder.jpg", StringComparison.OrdinalIgnoreCase) Then
                            picture.Properties.Locations = picture.Properties.Locations Or PictureLocations.FolderThumb
                            picture.Properties.Locations = picture.Properties.Locations And Not PictureLocations.LinkToSource
                        End If
                    Else
                        picture.Properties.Locations = picture.Properties.Locations And Not PictureLocations.FolderThumb
                    End If

                    ' Another picture already links an organised copy, so no second copy is
                    ' planned.
                    If hasLinkToOrganisedCopy Then
                        ' file has a linked copy already, so do not save organised copy
                        organisedPictureUrl = Url.Empty
                        picture.Properties.Locations = picture.Properties.Locations And Not PictureLocations.LinkToOrganisedCopy
                    ElseIf (picture.Properties.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource AndAlso sourcePictureUrl.IsEmpty Then
                        picture.Properties.Locations = picture.Properties.Locations And Not PictureLocations.LinkToSource
                    End If

                    ' If every flag was removed, the picture is embedded when there is no source,
                    ' or linked to the source when there is one, so it is always stored somewhere.
                    If picture.Properties.Locations = PictureLocations.None Then
                        If sourcePictureUrl.IsEmpty Then
                            picture.Properties.Locations = PictureLocations.EmbedInFile
                        Else
                            picture.Properties.Locations = PictureLocations.LinkToSource
                        End If
                    End If
                End If
            Else
                ' An existing picture that already holds FolderThumb keeps that option in the
                ' dialog even when the earlier check ruled it out.
                If Not canHaveFolderThumb AndAlso (picture.Properties.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
                    canHaveFolderThumb = True
                End If

                ' An existing organised copy keeps its current path rather than a newly built one.
                If (picture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
                    organisedPictureUrl = picture.Properties.LinkedFileUrl
                Else
                    If hasLinkToOrganisedCopy Then
                        ' file has a linked copy already, so do not save organised copy
                        organisedPictureUrl = Url.Empty
                    End If
                End If

                ' When no source URL is known, the picture's own link is used only if it is
                ' flagged LinkToSource.
                If sourcePictureUrl.IsEmpty Then
                    If (picture.Properties.Locations And PictureLocations.LinkToSource) <> PictureLocations.LinkToSource Then
                        sourcePictureUrl = Url.Empty
                    Else
                        sourcePictureUrl = picture.Properties.LinkedFileUrl
                    End If
                End If
            End If
            ' And binds before OrElse: the dialog shows when forced, or by default when the prompt
            ' setting is on or the file already has artwork. owner is used here, so any caller
            ' that can reach the dialog must pass a control.
            If showPrompt = TriState.True OrElse showPrompt = TriState.UseDefault AndAlso (Settings.GuiSettings.ConfirmationOptions.PromptForPictureSaveOptions OrElse file.Artwork.Count > 0) Then
                Dim fileName As String
                ' The dialog names the track by its title tag, or by its file name when the title
                ' is empty.
                If Not file.TagHasValue(TagCode.Title) Then
                    fileName = file.Url.Filename
                Else
                    fileName = file(TagCode.Title)
                End If
                ' Opens 80 px right of and 120 px below the owner. Over the main window it moves a
                ' further third of the width to the right; a 1200 px wide window adds 400.
                Dim location As New System.Drawing.Point(owner.Left + 80, owner.Top + 120)
                If owner Is MusicBeeApplication.MainWindow Then location.X += owner.Width \ 3
                Using artworkSaveAsDialog As New ArtworkSaveAsDialog(location)
                    artworkSaveAsDialog.TopMost = owner.FindForm.TopMost
                    artworkSaveAsDialog.Load(sourceArtwork, fileName, picture, file, organisedPictureUrl, sourcePictureUrl, file.Artwork.Count = 0 AndAlso Not file.Storage.IsRemoveableDevice, canHaveFolderThumb)
                    ' Cancel returns before LinkedFileUrl is set, although Locations may already
                    ' have been changed above.
                    If artworkSaveAsDialog.ShowDialog(owner) = DialogResult.Cancel Then Return False
                End Using
            End If
            ' LinkToSource wins over LinkToOrganisedCopy when both flags are set. A source link
            ' with an empty URL has its flag cleared, and a picture with neither flag gets an
            ' empty link.
            If (picture.Properties.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource Then
                picture.Properties.LinkedFileUrl = sourcePictureUrl
                If sourcePictureUrl.IsEmpty Then picture.Properties.Locations = picture.Properties.Locations And Not PictureLocations.LinkToSource
            ElseIf (picture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
                picture.Properties.LinkedFileUrl = organisedPictureUrl
            Else
                picture.Properties.LinkedFileUrl = Url.Empty
            End If
            Return True
        End Function

#End Region

#Region "Delete"

        ''' <summary>
        ''' Decides whether the file behind a removed picture link should be deleted. The default
        ''' answer follows the DeleteUnreferencedArtwork setting. Only folder thumbs and organised
        ''' copies with a link are considered; every other picture returns No.
        ''' </summary>
        Public Shared Function QueryDeletePictureFile(ByVal file As MediaFile, ByVal picture As Picture) As DialogResult
            Dim result As DialogResult
            Dim defaultValue As DialogResult
            If Not Settings.GuiSettings.ConfirmationOptions.DeleteUnreferencedArtwork Then
                defaultValue = DialogResult.No
            Else
                defaultValue = DialogResult.Yes
            End If
            If (picture.Properties.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb Then
                If FileManager.IsArtworkReferenced(FileLocation.GetFolderThumbUrl(file), file.Url) Then
                    ' Other tracks still use this folder.jpg, so the user is always asked
                    ' (Yes/No/Cancel, default No). The answer is returned at once and never
                    ' becomes the stored default.
                    Return MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Main.msg.Arfyctits", "Also remove 'folder.jpg' from your computer?{0}Other tracks in the same folder still reference it, but if its not removed then MusicBee will still display the image when playing this track."), Environment.NewLine), MessageBoxButtons.YesNoCancel, DialogResult.No)
                ElseIf Not Settings.GuiSettings.ConfirmationOptions.PromptDeleteArtwork Then
                    Return defaultValue
                Else
                    result = MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Main.msg.Althbr-dy", "All links to 'folder.jpg' have been removed - do you want it deleted?"), MessageBoxButtons.YesNo, defaultValue, MusicBee.Controls.ConfirmationDialog.ChooseSameNextTimeMessage, Settings.GuiSettings.ConfirmationOptions.PromptDeleteArtwork)
                End If
            ElseIf (picture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy AndAlso Not picture.Properties.LinkedFileUrl.IsEmpty Then
                ' Organised copies on an iPod, or ones still referenced by other tracks, are never
                ' deleted.
                If file.Storage.PortableDeviceType = PortableDeviceType.Ipod Then Return DialogResult.No
                If FileManager.IsArtworkReferenced(picture.Properties.LinkedFileUrl, file.Url) Then Return DialogResult.No
                If Not Settings.GuiSettings.ConfirmationOptions.PromptDeleteArtwork Then
                    Return defaultValue
                ElseIf file.Storage.IsFileTagsAndArtworkInDatabase Then
                    result = MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, Localisation.GetTranslation("Main.msg.Alttphbrft", "All links to this picture have been removed from the device - do you want it deleted?"), MessageBoxButtons.YesNo, defaultValue, MusicBee.Controls.ConfirmationDialog.ChooseSameNextTimeMessage, Settings.GuiSettings.ConfirmationOptions.PromptDeleteArtwork)
                ElseIf Not StorageManager.FileExists(picture.Properties.LinkedFileUrl) Then
                    Return DialogResult.No
                Else
                    result = MusicBee.Controls.ConfirmationDialog.ShowPrompt(MessageBoxIcon.Question, String.Format(Localisation.GetTranslation("Main.msg.Althbr-dy.2", "All links to '{0}' have been removed - do you want it deleted?"), picture.Properties.LinkedFileUrl.Filename), MessageBoxButtons.YesNo, defaultValue, MusicBee.Controls.ConfirmationDialog.ChooseSameNextTimeMessage, Settings.GuiSettings.ConfirmationOptions.PromptDeleteArtwork)
                End If
            Else
                Return DialogResult.No
            End If
            ' Reached only after a Yes/No prompt. If prompting is now off, the answer becomes the
            ' stored default; the second = is a comparison, so the setting is True only for Yes.
            If Not Settings.GuiSettings.ConfirmationOptions.PromptDeleteArtwork Then Settings.GuiSettings.ConfirmationOptions.DeleteUnreferencedArtwork = result = DialogResult.Yes
            Return result
        End Function

#End Region

#Region "Providers"

        Public Shared Function GetArtworkProviderList() As String
            Return MetadataHelper.GetProviderList(False, Settings.TaggingSettings.Artwork.Providers)
        End Function

        Public Shared Function ConfigureArtworkProviderList(ByVal owner As Form) As DialogResult
            ' Built-in artwork hosts come first, then any plugin hosts. On OK the settings list is
            ' rewritten in place by ConfigureProviderList.
            Dim allowableProviders As New List(Of WebHost)(New WebHost() {WebHost.FanArt, WebHost.ItunesArtwork, WebHost.LastFm, WebHost.GoogleArtwork, WebHost.GraceNote})
            allowableProviders.AddRange(PluginManager.ArtworkProviderHosts)
            Return MetadataHelper.ConfigureProviderList(owner, Localisation.GetTranslation("Main.msg.Artwork", "Artwork Providers"), Localisation.GetTranslation("Main.msg.aris", "enable and order the priority where artwork is retrieved from:"), allowableProviders.ToArray, Settings.TaggingSettings.Artwork.Providers)
        End Function

#End Region

    End Class
End Namespace
