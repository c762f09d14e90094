' Lets the user pick which album picture to keep for a track and where to store it: embedded in
' the file, linked as a folder thumbnail, linked to an organised copy, or linked to the source
' file. When the artwork came from a web host, Load builds a row of thumbnails, one column per
' host, and starts one background thread for each other host to query. Results reach the UI thread
' through SetPicture and SetPictureStatus. Clicking a thumbnail, or picking from the nested
' GoogleSearchDialog grid, loads that picture into primaryPicture. The checkbox handlers keep the
' storage options consistent, and EnableActionButton decides whether saving is possible.
' actionButton_Click writes the chosen data and location flags into the Picture given to Load.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports MusicBee.Net
Imports MusicBee.Settings
Imports System.Threading

Partial Friend NotInheritable Class ArtworkSaveAsPanel
  Inherits DesignerPanel

  ''' <summary>
  ''' Hosting dialog; the search dialog is placed 30 pixels in from its top-left corner.
  ''' </summary>
  Private ReadOnly parentDialog As ArtworkSaveAsDialog
  Private isLoadCompleted As Boolean = False
  ''' <summary>
  ''' While True, SetPicture and SetPictureStatus drop results that worker threads deliver late.
  ''' </summary>
  Private isClosing As Boolean = False
  Private targetFile As MediaFile
  Private targetPicture As Picture
  ''' <summary>
  ''' Copy of the Load argument, reused by linkPictureCheck_CheckedChanged to decide whether the
  ''' folder-thumbnail option may be enabled.
  ''' </summary>
  Private isFolderLinkAllowed As Boolean
  ''' <summary>
  ''' True only for writeable storage that is not a continuous stream; it also gates dontAskCheck.
  ''' </summary>
  Private isFileEmbedAllowed As Boolean
  ''' <summary>
  ''' Parent host of the column currently framed, or None when no column is framed; HighlightPicture
  ''' reads it to restore the previous column's look.
  ''' </summary>
  Private lastHighlightPicture As WebHost = WebHost.None
  ''' <summary>
  ''' Parent hosts in column order: configured providers first, then the default hosts that are not
  ''' configured.
  ''' </summary>
  Private allHosts As New List(Of WebHost)
  ''' <summary>
  ''' One thread per host being queried; Abort stops any that are still alive and empties the list.
  ''' </summary>
  Private workerThreads As New List(Of Thread)
  ''' <summary>
  ''' Font for a highlighted GoogleArtwork label; if building it throws, plain underline is used so
  ''' the label keeps its link look.
  ''' </summary>
  Private boldUnderline As Font

  Public Sub New(parent As ArtworkSaveAsDialog)

    MyBase.New()

    Me.parentDialog = parent
    Me.InitializeComponent()
    Localisation.SetTranslatedValues("Art", Me.Controls)
    Try
      Me.boldUnderline = New Font(Fonts.Bold, FontStyle.Bold Or FontStyle.Underline)
    Catch
      Me.boldUnderline = Fonts.Underline
    End Try

    ' Maps Enter and Escape on the hosting dialog to save and close.
    parent.AcceptButton = Me.actionButton
    parent.CancelButton = Me.closeButton

    ' primaryPicture has no Tag, so its full-size preview title gets no host prefix (see
    ' thumbnail_OriginalPictureRequested).
    AddHandler Me.primaryPicture.OriginalPictureRequested, AddressOf Me.thumbnail_OriginalPictureRequested

    AddHandler Me.embedInFileCheck.MouseClick, AddressOf Me.embedInFileCheck_MouseClick

    AddHandler Me.linkPictureCheck.MouseClick, AddressOf Me.linkPictureCheck_MouseClick
    AddHandler Me.linkPictureCheck.CheckedChanged, AddressOf Me.linkPictureCheck_CheckedChanged

    AddHandler Me.linkToFolderThumb.CheckedChanged, AddressOf Me.linkToFolderThumb_CheckedChanged
    AddHandler Me.linkToCopyOption.CheckedChanged, AddressOf Me.linkToCopyOption_CheckedChanged
    AddHandler Me.linkToSourceOption.CheckedChanged, AddressOf Me.linkToSourceOption_CheckedChanged

    AddHandler Me.actionButton.Click, AddressOf Me.actionButton_Click
    AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
  End Sub

  ''' <summary>
  ''' picture and targetFile are dereferenced unconditionally, so both must be set; empty
  ''' organisedPictureUrl or sourcePictureUrl hides the matching link option.
  ''' </summary>
  Public Sub Load(sourceArtwork As ArtworkInformation, trackName As String, picture As Picture, targetFile As MediaFile, organisedPictureUrl As Url, sourcePictureUrl As Url, allowSaveAsDefault As Boolean, isFolderLinkAllowed As Boolean)

    ' Set first, because checkbox changes made further down already raise handlers that read
    ' targetFile.
    Me.targetFile = targetFile
    Me.targetPicture = picture

    Dim otherHosts As New List(Of WebHost)
    ' Both branches account for the 125-pixel selector row: here the panel moves up by it,
    ' otherwise the row is hidden and its height removed.
    If sourceArtwork IsNot Nothing AndAlso sourceArtwork.Host <> WebHost.None Then
      Me.Top -= 125

      ' Starts as the four default hosts; each one also reached through a configured provider is
      ' removed, and the rest are appended after the configured hosts and marked as disabled.
      ' Example, assuming both providers are their own parent hosts: providers LastFm and
      ' ItunesArtwork give columns LastFm, ItunesArtwork, FanArt, GraceNote, GoogleArtwork.
      Dim possibleHosts As New List(Of WebHost)(New WebHost() {WebHost.FanArt, WebHost.GraceNote, WebHost.GoogleArtwork, WebHost.LastFm})
      Me.allHosts.Clear()
      For Each item As WebHost In TaggingSettings.Artwork.Providers
        Dim parentHost As WebHost = MetadataProvider.GetParentHost(item)
        ' Only the first provider of each host family gets a column; the provider itself, not its
        ' parent, is queued for querying unless it shares the source's family, whose column
        ' already shows the picture.
        If Not Me.allHosts.Contains(parentHost) Then
          Me.allHosts.Add(parentHost)
          If Not MetadataProvider.IsInSameHostFamily(item, sourceArtwork.Host) Then otherHosts.Add(item)
          possibleHosts.Remove(parentHost)
        End If
      Next
      Me.allHosts.AddRange(possibleHosts)

      Me.artworkSelectorPanel.SuspendLayout()

      ' Columns are 86 pixels apart from x = 18; the third column's label starts at 190 and its
      ' picture at 195.
      Dim baseLeft As Integer = 18
      For Each item As WebHost In Me.allHosts

        Dim nameLabel As New Label
        With nameLabel
          .AutoSize = False
          .Bounds = New Rectangle(baseLeft, 10, 74, 13)
          ' The "Label", "Picture" and "SizeLabel" name suffixes are the lookup keys used by
          ' HighlightPicture, SetPicture, SetPictureStatus and the relayout below, so they must
          ' stay in step.
          .Name = item.ToString & "Label"
          Select Case item
            Case WebHost.FanArt
              .Text = "fanart.tv"
            Case WebHost.GraceNote
              .Text = "gracenote"
            Case WebHost.GoogleArtwork
              .Text = "google"
              .Font = Fonts.Underline
            Case WebHost.ItunesArtwork
              .Text = "itunes store"
            Case WebHost.LastFm
              .Text = "last.fm"
            Case Else
              .Text = item.ToString.ToLower
          End Select
          .TextAlign = ContentAlignment.MiddleCenter
        End With

        Me.artworkSelectorPanel.Controls.Add(nameLabel)

        Dim hostPicture As New PictureBox()
        With hostPicture
          Dim pictureSize As Integer = 68
          .AllowShowFullPicture = True
          .Bounds = New Rectangle(baseLeft + 5, 28, pictureSize, pictureSize)
          .Font = Fonts.Small
          ' Disabled with a "searching..." text until SetPicture enables it with a result.
          .Enabled = False
          .Name = item.ToString & "Picture"
          ' The host in Tag tells the click and preview handlers which column raised the event.
          .Tag = item
          .Text = Localisation.GetTranslation("aTag.msg.searching...", "searching...")
        End With
        ' Only the GoogleArtwork column reacts to hovering, and only its name label opens the
        ' interactive search dialog.
        If item = WebHost.GoogleArtwork Then
          AddHandler nameLabel.MouseEnter, AddressOf Me.thumbnail_MouseEnter
          AddHandler nameLabel.MouseLeave, AddressOf Me.thumbnail_MouseLeave
          AddHandler nameLabel.MouseClick, AddressOf Me.header_MouseClick
          AddHandler hostPicture.MouseEnter, AddressOf Me.thumbnail_MouseEnter
          AddHandler hostPicture.MouseLeave, AddressOf Me.thumbnail_MouseLeave
        End If
        AddHandler hostPicture.Click, AddressOf Me.thumbnail_Click
        AddHandler hostPicture.OriginalPictureRequested, AddressOf Me.thumbnail_OriginalPictureRequested
        Me.artworkSelectorPanel.Controls.Add(hostPicture)

        Dim sizeLabel As New Label
        With sizeLabel
          .AutoSize = False
          .Bounds = New Rectangle(baseLeft, 93, 74, 13)
          .Font = Fonts.Small
          .Name = item.ToString & "SizeLabel"
          .TextAlign = ContentAlignment.MiddleCenter
        End With
        Me.artworkSelectorPanel.Controls.Add(sizeLabel)

        baseLeft += 86
      Next

      ' One shared frame with empty bounds until HighlightPicture places it around the chosen
      ' picture.
      Dim highlightFrame As New Label()
      With highlightFrame
        .AutoSize = False
        .Name = "highlight"
        .ShowBorders = True
        .Bounds = Rectangle.Empty
      End With
      Me.artworkSelectorPanel.Controls.Add(highlightFrame)

      Me.artworkSelectorPanel.ResumeLayout()
      ' The source host's column shows the picture being saved, so that host is not queried again.
      Me.SetPicture(sourceArtwork.Host, picture)
      ' Hosts that are not configured are never queried; their columns only show the status text.
      For Each item As WebHost In possibleHosts
        Me.SetPictureStatus(item, Localisation.GetTranslation("Art.msg.diinpr", "disabled in preferences"))
      Next
      ' Failed hosts are taken out of the query list and shown as no match, except those in the
      ' source's family, whose column keeps the source picture.
      If sourceArtwork.FailedHosts IsNot Nothing Then
        For Each item As WebHost In sourceArtwork.FailedHosts
          If Not MetadataProvider.IsInSameHostFamily(item, sourceArtwork.Host) Then
            otherHosts.Remove(item)
            Me.SetPictureStatus(item, Localisation.GetTranslation("Art.msg.noma", "no match"))
          End If
        Next
      End If

    Else
      Me.artworkSelectorPanel.Visible = False
      Me.saveToPanel.Top = 0
      Me.Height -= 125
    End If
    ' Makes the main preview square.
    Me.primaryPicture.Width = Me.primaryPicture.Height

    Dim targetStorage As Storage = targetFile.Storage

    Me.isFolderLinkAllowed = isFolderLinkAllowed
    Me.isFileEmbedAllowed = targetStorage.IsWriteable AndAlso Not targetFile.IsContinuousStream
    If Not Me.isFileEmbedAllowed Then
      Me.embedInFileCheck.Enabled = False
    Else
      Me.embedInFileCheck.Checked = picture.Properties.EmbedInFile
    End If
    ' Raises linkPictureCheck_CheckedChanged, which enables the link options to suit the target's
    ' URL scheme.
    Me.linkPictureCheck.Checked = picture.Properties.LinkToFile

    ' An unlinked picture takes its defaults from settings: the global album picture locations, or
    ' a removable device's own sync settings. A linked picture keeps its current locations.
    ' Because copy and source exclude each other through their handlers, a flag set holding both
    ' ends with source checked, since that assignment comes last and clears copy.
    If Not picture.Properties.LinkToFile Then
      Me.linkToCopyOption.Checked = True
      If Not targetStorage.IsRemoveableDevice Then
        Me.linkToFolderThumb.Checked = (TaggingSettings.Artwork.AlbumPictureLocations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb
        Me.linkToCopyOption.Checked = (TaggingSettings.Artwork.AlbumPictureLocations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy
        Me.linkToSourceOption.Checked = (TaggingSettings.Artwork.AlbumPictureLocations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource AndAlso Not sourcePictureUrl.IsEmpty
      Else
        Me.linkToFolderThumb.Checked = (targetStorage.SyncSettings.ArtworkLocation And PictureLocations.FolderThumb) = PictureLocations.FolderThumb
        Me.linkToCopyOption.Checked = (targetStorage.SyncSettings.ArtworkLocation And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy
        Me.linkToSourceOption.Checked = (targetStorage.SyncSettings.ArtworkLocation And PictureLocations.LinkToSource) = PictureLocations.LinkToSource AndAlso Not sourcePictureUrl.IsEmpty
      End If
    Else
      Me.linkToFolderThumb.Checked = (picture.Properties.Locations And PictureLocations.FolderThumb) = PictureLocations.FolderThumb
      Me.linkToCopyOption.Checked = (picture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy
      Me.linkToSourceOption.Checked = (picture.Properties.Locations And PictureLocations.LinkToSource) = PictureLocations.LinkToSource AndAlso Not sourcePictureUrl.IsEmpty
    End If

    ' With tags and artwork kept in the device database, the folder-thumbnail option and organised
    ' path are hidden, and the controls below move up 24 or 42 pixels to close the gap.
    If targetStorage.IsFileTagsAndArtworkInDatabase Then
      Me.linkToFolderThumb.Visible = False
      Me.linkToCopyOption.Top -= 24
      If targetStorage.PortableDeviceType = PortableDeviceType.Ipod Then
        Me.linkToCopyOption.Text = Localisation.GetTranslation("Art.msg.sttid", "save to the iPod database")
      End If
      Me.organisedCopyLocation.Visible = False
      Me.sourceLocation.Top -= 42
      Me.linkToSourceOption.Top -= 42
      Me.dontAskCheck.Top -= 42
      Me.actionButton.Top -= 42
      Me.closeButton.Top -= 42
      Me.saveToPanel.Height -= 42
      Me.Height -= 42
    ElseIf organisedPictureUrl.IsEmpty Then
      Me.linkToCopyOption.Visible = False
      Me.organisedCopyLocation.Visible = False
      Me.linkToSourceOption.Top -= 42
      Me.linkToSourceOption.Text = Localisation.GetTranslation("Art.msg.lttopf", "link to the original picture file")
      Me.sourceLocation.Top -= 42
      Me.dontAskCheck.Top -= 42
      Me.actionButton.Top -= 42
      Me.closeButton.Top -= 42
      Me.saveToPanel.Height -= 42
      Me.Height -= 42
      If Me.linkToCopyOption.Checked Then Me.linkToSourceOption.Checked = True
    Else
      ' The full URL is shown when the picture folder is not under the track's folder; otherwise
      ' the file name is enough.
      If targetFile IsNot Nothing AndAlso Not targetFile.Url.FolderPath.IsParentOf(organisedPictureUrl.FolderPath) Then
        Me.organisedCopyLocation.Text = CStr(organisedPictureUrl)
      Else
        Me.organisedCopyLocation.Text = organisedPictureUrl.Filename
      End If
    End If
    ' Hides the source option when there is no source, or when the source is the organised copy
    ' that is already linked. A checked source choice then falls back to copy, or is cleared if
    ' there is no copy either.
    If sourcePictureUrl.IsEmpty OrElse (organisedPictureUrl = sourcePictureUrl AndAlso (picture.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy) Then
      Me.linkToSourceOption.Visible = False
      Me.sourceLocation.Visible = False
      If organisedPictureUrl.IsEmpty Then
        Me.linkToSourceOption.Checked = False
      ElseIf Me.linkToSourceOption.Checked Then
        Me.linkToCopyOption.Checked = True
      End If
    Else
      Me.sourceLocation.Text = CStr(sourcePictureUrl)
    End If

    ' When there is nothing to link to and folder links are not allowed, all linking controls are
    ' hidden, leaving only embedding.
    If organisedPictureUrl.IsEmpty AndAlso sourcePictureUrl.IsEmpty AndAlso Not isFolderLinkAllowed Then
      Me.linkPictureCheck.Visible = False
      Me.linkToFolderThumb.Visible = False
      Me.linkToCopyOption.Visible = False
      Me.organisedCopyLocation.Visible = False
    End If

    ' Read-only storage cannot take embedded art or written copies, so only linking to the source
    ' remains, with the link checkbox forced on.
    If Not targetStorage.IsWriteable Then
      Me.linkPictureCheck.Checked = True
      Me.embedInFileCheck.Enabled = False
      Me.linkToCopyOption.Enabled = False
      Me.linkToFolderThumb.Enabled = False
      Me.linkToSourceOption.Checked = True
    End If

    ' Offered only when embedding is possible.
    Me.dontAskCheck.Visible = allowSaveAsDefault AndAlso Me.isFileEmbedAllowed

    Me.ScaleToFont()

    ' After font scaling, each name label sits just above its scaled picture and each size label
    ' just below it, both 6 pixels wider on each side.
    If sourceArtwork IsNot Nothing AndAlso sourceArtwork.Host <> WebHost.None Then
      For Each item As WebHost In Me.allHosts
        Dim pictureBounds As Rectangle = Me.artworkSelectorPanel.Controls.Item(item.ToString & "Picture").Bounds
        Me.artworkSelectorPanel.Controls.Item(item.ToString & "Label").Bounds = New Rectangle(pictureBounds.Left - 6, pictureBounds.Top - Display.DefaultFontHeight - 4, pictureBounds.Width + 12, Display.DefaultFontHeight)
        Me.artworkSelectorPanel.Controls.Item(item.ToString & "SizeLabel").Bounds = New Rectangle(pictureBounds.Left - 6, pictureBounds.Bottom + 3, pictureBounds.Width + 12, Display.DefaultFontHeight)
      Next
    End If

    ' Defaults
    Me.primaryPicture.Location = New Drawing.Point(Me.organisedCopyLocation.Right - Me.primaryPicture.Width, Me.primaryPicture.Location.Y)
    ' Shown right-aligned with the organised path.
    Me.primaryPicture.Load(picture)
    ' saveToPanel.Top is above 0 only when the selector row is shown, which also guarantees
    ' sourceArtwork is set here.
    If Me.saveToPanel.Top > 0 Then Me.HighlightPicture(sourceArtwork.Host)

    ' Start loading other hosts
    For Each item As WebHost In otherHosts
      ' Each thread receives its host as the start parameter.
      Dim thread As New Thread(AddressOf Me.ExecuteLoadPictures)
      Me.workerThreads.Add(thread)
      thread.IsBackground = True
      thread.Start(item)
    Next

    ' Runs once the checkboxes have their final states, because those states decide whether saving
    ' is possible.
    Me.EnableActionButton()
    Me.isLoadCompleted = True
  End Sub

  Private Sub Abort()
    For Each item As Thread In Me.workerThreads
      If item.IsAlive Then item.Abort()
    Next
    Me.workerThreads.Clear()
  End Sub

  ''' <summary>
  ''' Runs on a worker thread and queries one host by album artist, album and title, passing the
  ''' host through as the progress callback's parameter. Control updates go through Invoke onto the
  ''' UI thread. Any exception is shown as no match, and a failure of that Invoke is swallowed so
  ''' the thread ends quietly.
  ''' </summary>
  Private Sub ExecuteLoadPictures(parameters As Object)
    Dim host As WebHost = DirectCast(parameters, WebHost)
    Try
      Dim albumArtwork As BufferedData = WebServices.ArtworkQuery.GetArtwork(targetFile(TagCode.AlbumArtist), targetFile(TagCode.Album), targetFile(TagCode.Title), False, host, AddressOf Me.ExecuteLoadPicturesProgress, host)
      If albumArtwork.Value Is Nothing Then
        MusicBeeApplication.Invoke(New SetPictureStatusDelegate(AddressOf Me.SetPictureStatus), New Object() {host, Localisation.GetTranslation("Art.msg.noma", "no match")})
      Else
        MusicBeeApplication.Invoke(New SetPictureDelegate(AddressOf Me.SetPicture), New Object() {host, New Picture(PictureCategory.AlbumCover, albumArtwork)})
      End If
    Catch
      Try
        MusicBeeApplication.Invoke(New SetPictureStatusDelegate(AddressOf Me.SetPictureStatus), New Object() {host, Localisation.GetTranslation("Art.msg.noma", "no match")})
      Catch
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' Progress is a fraction; 0.4567 is shown as "download... 45.7%".
  ''' </summary>
  Private Sub ExecuteLoadPicturesProgress(progress As Double, callerParameters As Object)
    MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                   Me.SetPictureStatus(DirectCast(callerParameters, WebHost), "download... " & (progress * 100).ToString("0.0") & "%")
                                                 End Sub))
  End Sub

  ''' <summary>
  ''' Local has no column and is ignored. A host in the family already framed is a no-op, so
  ''' repeated clicks do nothing. The previous column gets its normal font and border back;
  ''' GoogleArtwork keeps its underline. The new column turns bold, loses its border, and gets the
  ''' frame 2 pixels outside it on each side: a 68-pixel picture at (23,28) gives a frame at (21,26)
  ''' that is 72 pixels square.
  ''' </summary>
  Private Sub HighlightPicture(pictureHost As WebHost)
    If pictureHost = WebHost.Local Then Return
    If MetadataProvider.IsInSameHostFamily(pictureHost, Me.lastHighlightPicture) Then Return

    If Me.lastHighlightPicture <> WebHost.None Then
      Me.artworkSelectorPanel.Controls.Item(Me.lastHighlightPicture.ToString & "Label").Font = If(Me.lastHighlightPicture = WebHost.GoogleArtwork, Fonts.Underline, Fonts.Default)
      DirectCast(Me.artworkSelectorPanel.Controls.Item(Me.lastHighlightPicture.ToString & "Picture"), PictureBox).ShowBorders = True
    End If

    Me.lastHighlightPicture = MetadataProvider.GetParentHost(pictureHost)
    Me.artworkSelectorPanel.Controls.Item(Me.lastHighlightPicture.ToString & "Label").Font = If(Me.lastHighlightPicture = WebHost.GoogleArtwork, Me.boldUnderline, Fonts.Bold)

    Dim pictureBox As PictureBox = DirectCast(Me.artworkSelectorPanel.Controls.Item(Me.lastHighlightPicture.ToString & "Picture"), PictureBox)
    pictureBox.ShowBorders = False
    Me.artworkSelectorPanel.Controls.Item("highlight").Bounds = New Rectangle(pictureBox.Left - 2, pictureBox.Top - 2, pictureBox.Width + 4, pictureBox.Height + 4)
  End Sub

  Private Delegate Sub SetPictureDelegate(pictureHost As WebHost, picture As Picture)
  ''' <summary>
  ''' Results are shown in the column of the parent host, which becomes clickable; a 600 by 600
  ''' picture gets the size text "600x600".
  ''' </summary>
  Private Sub SetPicture(pictureHost As WebHost, picture As Picture)
    If Me.isClosing OrElse pictureHost = WebHost.Local Then Return

    Dim pictureSize As Drawing.Size = picture.GetSize
    Dim pictureHostKey As WebHost = MetadataProvider.GetParentHost(pictureHost)
    Dim container As PictureBox = DirectCast(Me.artworkSelectorPanel.Controls.Item(pictureHostKey.ToString & "Picture"), PictureBox)
    container.Enabled = True
    container.Load(picture)
    Me.artworkSelectorPanel.Controls.Item(pictureHostKey.ToString & "SizeLabel").Text = pictureSize.Width & "x" & pictureSize.Height
  End Sub

  Private Delegate Sub SetPictureStatusDelegate(pictureHost As WebHost, status As String)
  ''' <summary>
  ''' Writes the status into the column's picture box text, such as progress, no match or disabled.
  ''' </summary>
  Private Sub SetPictureStatus(pictureHost As WebHost, status As String)
    If Me.isClosing OrElse pictureHost = WebHost.Local Then Return

    Dim pictureHostKey As WebHost = MetadataProvider.GetParentHost(pictureHost)
    Me.artworkSelectorPanel.Controls.Item(pictureHostKey.ToString & "Picture").Text = status
  End Sub

#Region "Artwork Control"


#Region "EventHandlers"
  Private Sub pictureCategoryControl_SelectedIndexChanged(sender As Object, e As EventArgs)
    ' Stores the selected category enum value on the picture being edited.
    Me.targetPicture.Properties.Category = DirectCast(DirectCast(DirectCast(sender, ComboBox).SelectedItem, EnumInfo).Value, PictureCategory)
  End Sub

  ''' <summary>
  ''' Hand cursor over the GoogleArtwork label or picture, to mark it as clickable.
  ''' </summary>
  Private Sub thumbnail_MouseEnter(sender As Object, e As EventArgs)
    With DirectCast(Me.artworkSelectorPanel.Controls.Item("GoogleArtworkLabel"), Label)
      .Cursor = Cursors.Hand
      .Font = If(Me.lastHighlightPicture = WebHost.GoogleArtwork, Me.boldUnderline, Fonts.Underline)
    End With
  End Sub

  Private Sub thumbnail_MouseLeave(sender As Object, e As EventArgs)
    With DirectCast(Me.artworkSelectorPanel.Controls.Item("GoogleArtworkLabel"), Label)
      .Cursor = Cursors.Default
      .Font = If(Me.lastHighlightPicture = WebHost.GoogleArtwork, Me.boldUnderline, Fonts.Underline)
    End With
  End Sub

  ''' <summary>
  ''' Opens the search dialog near the hosting dialog; a cancel or no selection leaves everything
  ''' unchanged.
  ''' </summary>
  Private Sub header_MouseClick(sender As Object, e As EventArgs)
    Using dialog As New GoogleSearchDialog(New Drawing.Point(Me.parentDialog.Left + 30, Me.parentDialog.Top + 30), Me.targetFile(TagCode.AlbumArtist), Me.targetFile(TagCode.Album), Me.targetFile(TagCode.Title))
      If dialog.ShowDialog(Me) <> DialogResult.OK OrElse dialog.ClickedImage Is Nothing Then Return
      Try
        ' Converts the chosen bitmap to picture data; if that throws, the user gets an error and
        ' nothing is loaded.
        Dim clickedPicture As New Picture(PictureCategory.AlbumCover, ImagingHelper.GetData(dialog.ClickedImage))
        Me.SetPicture(WebHost.GoogleArtwork, clickedPicture)
        ' Overrides the size text from SetPicture with the downloaded bitmap's own dimensions.
        DirectCast(Me.artworkSelectorPanel.Controls.Item("GoogleArtworkSizeLabel"), Label).Text = dialog.ClickedImage.Width & "x" & dialog.ClickedImage.Height
        If Me.lastHighlightPicture <> WebHost.GoogleArtwork Then Me.HighlightPicture(WebHost.GoogleArtwork)
        Me.primaryPicture.Load(clickedPicture)
        Me.EnableActionButton()
      Catch
        ConfirmationDialog.ShowError("Not a valid image file")
      Finally
        ' The bitmap is disposed after its data has been copied, and it is known to be set because
        ' of the early return above.
        dialog.ClickedImage.Dispose()
      End Try
    End Using
  End Sub

  ''' <summary>
  ''' Frames the clicked column and makes its picture the one to save.
  ''' </summary>
  Private Sub thumbnail_Click(sender As Object, e As EventArgs)
    Dim container As PictureBox = DirectCast(sender, PictureBox)
    Me.HighlightPicture(DirectCast(container.Tag, WebHost))
    Me.primaryPicture.Load(container.Picture)
    Me.EnableActionButton()
  End Sub

  ''' <summary>
  ''' Supplies the full-size preview; thumbnails carry a host in Tag, so their title reads "host:
  ''' artist and title".
  ''' </summary>
  Private Sub thumbnail_OriginalPictureRequested(sender As Object, ByRef picture As Picture, ByRef title As String)
    Dim thumbnail As PictureBox = DirectCast(sender, PictureBox)
    picture = thumbnail.Picture
    title = Me.targetFile(TagCode.ArtistAndTitle)
    If thumbnail.Tag IsNot Nothing Then title = DirectCast(thumbnail.Tag, WebHost).ToString & ": " & title
  End Sub

  ''' <summary>
  ''' A write-protected target file cannot take embedded art, so embedding is undone, linking is
  ''' forced on and the user is told. Otherwise unchecking embed turns linking on, so that one
  ''' storage choice is always made.
  ''' </summary>
  Private Sub embedInFileCheck_MouseClick(sender As Object, e As MouseEventArgs)
    If Not Me.targetFile.Url.IsEmpty AndAlso Me.targetFile.IsFileWriteProtected Then
      Me.embedInFileCheck.Checked = False
      Me.linkPictureCheck.Checked = True
      ConfirmationDialog.ShowInformation(Localisation.GetTranslation("Art.msg.Ttfcbwt(tf", "The target file cannot be written to (check the file read-only, system settings)"))
    Else
      If Not Me.embedInFileCheck.Checked Then Me.linkPictureCheck.Checked = True
      Me.EnableActionButton()
    End If
  End Sub

  Private Sub linkPictureCheck_MouseClick(sender As Object, e As MouseEventArgs)
    ' Keeps at least one of embed or link checked: unchecking link brings embed back when
    ' possible, otherwise link is re-checked.
    If Not Me.linkPictureCheck.Checked Then
      If Not Me.embedInFileCheck.Enabled Then
        Me.linkPictureCheck.Checked = True
      Else
        Me.embedInFileCheck.Checked = True
      End If
      Me.EnableActionButton()
    End If
  End Sub

  Private Sub linkPictureCheck_CheckedChanged(sender As Object, e As EventArgs)
    If Me.linkPictureCheck.Checked Then
      ' A web-hosted track can only link to the picture's source.
      If Me.targetFile.Url.Scheme = UrlScheme.Web Then
        Me.linkToFolderThumb.Enabled = False
        Me.linkToCopyOption.Enabled = False
        Me.linkToSourceOption.Enabled = True
      Else
        Me.linkToFolderThumb.Enabled = Me.isFolderLinkAllowed
        Me.linkToCopyOption.Enabled = True
        Me.linkToSourceOption.Enabled = True
      End If
    Else
      Me.linkToFolderThumb.Enabled = False
      Me.linkToCopyOption.Enabled = False
      Me.linkToSourceOption.Enabled = False
    End If
    Me.EnableActionButton()
  End Sub

  Private Sub linkToFolderThumb_CheckedChanged(sender As Object, e As EventArgs)
    Me.EnableActionButton()
  End Sub

  Private Sub linkToCopyOption_CheckedChanged(sender As Object, e As EventArgs)
    Me.EnableActionButton()
    ' Copy and source are mutually exclusive, and each location text is enabled only while its
    ' option is checked.
    If Me.linkToCopyOption.Checked Then Me.linkToSourceOption.Checked = False
    Me.organisedCopyLocation.Enabled = Me.linkToCopyOption.Checked
  End Sub

  Private Sub linkToSourceOption_CheckedChanged(sender As Object, e As EventArgs)
    Me.EnableActionButton()
    If Me.linkToSourceOption.Checked Then Me.linkToCopyOption.Checked = False
    Me.sourceLocation.Enabled = Me.linkToSourceOption.Checked
  End Sub

  ''' <summary>
  ''' Saving needs a picture plus either embedding, or linking with at least one link target chosen.
  ''' </summary>
  Private Sub EnableActionButton()
    If Me.primaryPicture.Picture Is Nothing Then
      Me.actionButton.Enabled = False
    Else
      Me.actionButton.Enabled = Me.embedInFileCheck.Checked OrElse (Me.linkPictureCheck.Checked AndAlso (Me.linkToFolderThumb.Checked OrElse Me.linkToCopyOption.Checked OrElse Me.linkToSourceOption.Checked))
    End If
  End Sub

  Private Sub actionButton_Click(sender As Object, e As EventArgs)
    Me.targetPicture.Data = Me.primaryPicture.Picture.Data
    ' Locations are rebuilt from scratch; copy takes precedence over source if both are checked.
    Me.targetPicture.Properties.Locations = PictureLocations.None
    If Me.embedInFileCheck.Checked Then Me.targetPicture.Properties.Locations = Me.targetPicture.Properties.Locations Or PictureLocations.EmbedInFile
    If Me.linkPictureCheck.Checked Then
      If Me.linkToFolderThumb.Checked Then Me.targetPicture.Properties.Locations = Me.targetPicture.Properties.Locations Or PictureLocations.FolderThumb
      If Me.linkToCopyOption.Checked Then
        Me.targetPicture.Properties.Locations = Me.targetPicture.Properties.Locations Or PictureLocations.LinkToOrganisedCopy
      ElseIf Me.linkToSourceOption.Checked Then
        Me.targetPicture.Properties.Locations = Me.targetPicture.Properties.Locations Or PictureLocations.LinkToSource
      End If
    End If
    ' Only honoured while the checkbox is shown.
    If Me.dontAskCheck.Visible AndAlso Me.dontAskCheck.Checked Then GuiSettings.ConfirmationOptions.PromptForPictureSaveOptions = False
    Me.OnPanelClosing(DialogResult.OK)
  End Sub

  Private Sub closeButton_Click(sender As Object, e As EventArgs)
    Me.OnPanelClosing(DialogResult.Cancel)
  End Sub

#End Region

  ''' <summary>
  ''' Modal grid of up to 15 thumbnails from a web artwork search, in 5 columns by 3 rows, filled by
  ''' a background loader. Clicking a thumbnail downloads the full image into ClickedImage and
  ''' closes with OK. The caller owns ClickedImage, because Dispose here does not release it.
  ''' </summary>
  Private NotInheritable Class GoogleSearchDialog
    Inherits Controls.Form

    Public ClickedImage As Bitmap = Nothing
    Private isClosing As Boolean = False
    Private mainPanel As New Controls.Panel()
    Private prompt As New Controls.Label()
    Private closeButton As New Controls.Button()

    Private artistName As String
    Private album As String
    Private trackTitle As String
    Private artworkLoader As Thread

    ''' <summary>
    ''' Slots fill without gaps, because the slot index only advances after a thumbnail is obtained.
    ''' </summary>
    Private pictures(14) As Bitmap 'thumbnails loading
    Private pictureLinks(14) As ArtworkLink 'corresponding link

    Private lastHighlightPictureIndex As Integer = -1

    ''' <summary>
    ''' Cell geometry: a 130-pixel image area, a 136-pixel column pitch, and a 150-pixel row pitch
    ''' that leaves room for the size text.
    ''' </summary>
    Private ReadOnly px130 As Integer = Display.GetDpiScaledWidth(130)
    Private ReadOnly px136 As Integer = Display.GetDpiScaledWidth(136)
    Private ReadOnly px150 As Integer = Display.GetDpiScaledWidth(150)

    Public Sub New(location As Drawing.Point, artistName As String, album As String, trackTitle As String)
      Me.artistName = artistName
      Me.album = album
      Me.trackTitle = trackTitle
      Me.Text = Localisation.GetTranslation("Main.menu.GoSe", "Google Search")
      Me.SuspendLayout()
      ' 700 by 530 pixels at the default DPI; the prompt goes bottom-left and the 70-pixel Cancel
      ' button bottom-right.
      Me.SetClientSize(Display.GetDpiScaledSize(New Drawing.Size(700, 530)))

      Me.mainPanel.SuspendLayout()
      Me.mainPanel.Bounds = Me.ClientRectangle

      Me.prompt.Text = Localisation.GetTranslation("Art.msg.Selpic", "Select a picture by clicking on it")
      Me.prompt.Location = New Drawing.Point(mainPanel.Left + Display.DpiScaledPx(5), mainPanel.Height - Button.DefaultHeight - Display.DpiScaledPx(6))
      Me.prompt.Initialise()

      Me.closeButton.DialogResult = DialogResult.Cancel
      Me.closeButton.Text = Localisation.CancelValue
      Me.closeButton.Bounds = New Rectangle(mainPanel.Width - Display.GetFontScaledWidth(70) - Display.DpiScaledPx(8), mainPanel.Height - Button.DefaultHeight - Display.DpiScaledPx(8), Display.GetFontScaledWidth(70), Button.DefaultHeight)

      Me.mainPanel.Controls.AddRange(New System.Windows.Forms.Control() {Me.prompt, Me.closeButton})
      Me.closeButton.Initialise()
      Me.mainPanel.Initialise()

      Me.Controls.Add(Me.mainPanel)
      Me.mainPanel.ResumeLayout(False)

      SetBoundedLocation(Me, location, True)
      Me.CancelButton = Me.closeButton
      ' Any close other than a successful click reports Cancel.
      Me.DialogResult = DialogResult.Cancel
      Me.ResumeLayout(False)

      AddHandler Me.closeButton.Click, AddressOf Me.closeButton_Click
      AddHandler Me.mainPanel.Paint, AddressOf Me.mainPanel_Paint
      AddHandler Me.mainPanel.MouseMove, AddressOf Me.mainPanel_MouseMove
      AddHandler Me.mainPanel.MouseLeave, AddressOf Me.mainPanel_MouseLeave
      AddHandler Me.mainPanel.MouseClick, AddressOf Me.mainPanel_MouseClick
    End Sub

    ''' <summary>
    ''' Sets isClosing so the loader stops posting draws, aborts the loader, and releases the
    ''' thumbnails before the base dispose runs.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(disposing As Boolean)
      Me.isClosing = True
      Try
        If Me.artworkLoader IsNot Nothing AndAlso Me.artworkLoader.IsAlive Then
          Me.artworkLoader.Abort()
          Me.artworkLoader = Nothing
        End If
        For i As Integer = 0 To 14
          If Me.pictures(i) IsNot Nothing Then
            Me.pictures(i).Dispose()
          End If
        Next
      Finally
        MyBase.Dispose(disposing)
      End Try
    End Sub

    ''' <summary>
    ''' Starting the loader here means the panel exists before any thumbnail is drawn into it.
    ''' </summary>
    Protected Overrides Sub OnCreateControl()
      Me.artworkLoader = New Thread(AddressOf Me.ExecuteRetrieveArtwork)
      Me.artworkLoader.IsBackground = True
      Me.artworkLoader.Start()
    End Sub

    ''' <summary>
    ''' Searches by artist and album only. Each thumbnail is fetched scaled to fit 130 pixels,
    ''' stored, then drawn at once on the UI thread. A failed item leaves the slot free for the next
    ''' link. After 15 slots, or once closing starts, the loop stops; any other exception ends
    ''' loading silently.
    ''' </summary>
    Private Sub ExecuteRetrieveArtwork()
      Try
        With WebServices.Google.GetArtworkList(Me.artistName, Me.album)
          Dim thumbLeft As Integer = Display.DpiScaledPx(6)
          Dim thumbTop As Integer = Display.DpiScaledPx(6)
          Dim j As Integer = 0
          For i As Integer = 0 To .Count - 1
            If j > 14 Then Exit For
            Try
              Dim link As ArtworkLink = .Item(i)
              Me.pictureLinks(j) = link
              Dim thumbnail As Bitmap = ImagingHelper.GetBitmap(DownloadManager.DownloadData(Me.pictureLinks(j).ThumbUrl), New Drawing.Size(Me.px130, Me.px130))
              If thumbnail Is Nothing Then Continue For
              Me.pictures(j) = thumbnail
              j += 1
              If Me.isClosing Then Return
              MusicBeeApplication.Invoke(New MethodInvoker(Sub()
                                                             Using g As Graphics = Me.mainPanel.CreateGraphics
                                                               Me.DrawPicture(g, thumbLeft, thumbTop, thumbnail, link)
                                                             End Using
                                                           End Sub))
            Catch
            End Try

            ' Next cell from the slot count; at 100% DPI, slot 7 is column 2, row 1, so left = 6 +
            ' 2 × 136 = 278 and top = 6 + 150 = 156.
            thumbLeft = Display.DpiScaledPx(6) + (j Mod 5) * Me.px136
            thumbTop = Display.DpiScaledPx(6) + (j \ 5) * Me.px150
          Next
        End With
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Redraws every filled slot on the same grid, wrapping to a new row after each fifth slot.
    ''' </summary>
    Private Sub mainPanel_Paint(sender As Object, e As PaintEventArgs)
      Dim thumbLeft As Integer = Display.DpiScaledPx(6)
      Dim thumbTop As Integer = Display.DpiScaledPx(6)

      For i As Integer = 0 To 14
        If Me.pictures(i) IsNot Nothing Then
          Me.DrawPicture(e.Graphics, thumbLeft, thumbTop, Me.pictures(i), Me.pictureLinks(i))
        End If

        thumbLeft += Me.px136
        If i Mod 5 = 4 Then
          thumbLeft = Display.DpiScaledPx(6)
          thumbTop += Me.px150
        End If
      Next
    End Sub

    ''' <summary>
    ''' Centres the image in the 130-pixel square and puts the full-size dimensions under it when
    ''' known. A 130 by 98 image in a cell at (6,6) is drawn at (6,22), with its text starting at y
    ''' = 122.
    ''' </summary>
    Private Sub DrawPicture(g As System.Drawing.Graphics, x As Integer, y As Integer, image As System.Drawing.Bitmap, link As MusicBee.Media.ArtworkLink)
      g.DrawImage(image, New Drawing.Point(x + (Me.px130 - image.Width) \ 2, y + (Me.px130 - image.Height) \ 2))
      If link.Size <> Drawing.Size.Empty Then
        TextRenderer.DrawText(g, link.Size.Width & "x" & link.Size.Height, Fonts.SmallBold, New Drawing.Rectangle(x, y + (Me.px130 - image.Height) \ 2 + image.Height + 2, Me.px130, Display.SmallFontHeight), CurrentTheme.Colors.InputPanel.Default.ForeColor, CurrentTheme.Colors.InputPanel.Default.BackColor, TextFormatFlags.HorizontalCenter)
      End If
    End Sub

    ''' <summary>
    ''' Hit test: the point must lie past the 6-pixel cell margin and within 136 pixels of its row
    ''' start; anything else, or an index above 14, gives -1. At 100% DPI, (300,170) gives row 164 \
    ''' 150 = 1 and column 294 \ 136 = 2, so index 7.
    ''' </summary>
    Private Function GetPictureIndex(pt As System.Drawing.Point) As Integer
      If pt.X Mod Me.px136 >= Display.DpiScaledPx(6) AndAlso pt.Y Mod Me.px150 >= Display.DpiScaledPx(6) AndAlso pt.Y Mod Me.px150 <= Me.px136 Then
        Dim i As Integer = ((pt.Y - Display.DpiScaledPx(6)) \ Me.px150) * 5 + (pt.X - Display.DpiScaledPx(6)) \ Me.px136
        If i < 15 Then Return i
      End If
      Return -1
    End Function

    Private Sub mainPanel_MouseMove(sender As Object, e As MouseEventArgs)
      Dim i As Integer = Me.GetPictureIndex(e.Location)
      ' Redraws only when the hovered slot changes.
      If i = Me.lastHighlightPictureIndex Then Return
      Using g As Graphics = Me.mainPanel.CreateGraphics
        Dim frame As Bitmap
        If Me.lastHighlightPictureIndex <> -1 Then
          frame = Me.pictures(Me.lastHighlightPictureIndex)
          If frame IsNot Nothing Then
            Using pen As New Pen(CurrentTheme.Colors.InputPanel.Default.BackColor)
              ' Erases the old frame by redrawing it in the background colour, 1 pixel outside the
              ' centred image.
              g.DrawRectangle(pen, New Rectangle(Display.DpiScaledPx(6) + ((Me.lastHighlightPictureIndex Mod 5) * Me.px136 + (Me.px130 - frame.Width) \ 2) - 1, Display.DpiScaledPx(6) + ((Me.lastHighlightPictureIndex \ 5) * Me.px150 + (Me.px130 - frame.Height) \ 2) - 1, frame.Width + 1, frame.Height + 1))
            End Using
          End If
        End If
        If i <> -1 Then
          frame = Me.pictures(i)
          If frame Is Nothing Then
            ' An empty slot counts as no hover, so leaving it later needs no erase.
            i = -1
          Else
            Using pen As New Pen(CurrentTheme.Colors.Controls.ArtworkFrame)
              g.DrawRectangle(pen, New Rectangle(Display.DpiScaledPx(6) + ((i Mod 5) * Me.px136 + (Me.px130 - frame.Width) \ 2) - 1, Display.DpiScaledPx(6) + ((i \ 5) * Me.px150 + (Me.px130 - frame.Height) \ 2) - 1, frame.Width + 1, frame.Height + 1))
            End Using
          End If
        End If
      End Using
      Me.lastHighlightPictureIndex = i
    End Sub

    ''' <summary>
    ''' Erases any remaining frame once the mouse leaves the grid.
    ''' </summary>
    Private Sub mainPanel_MouseLeave(sender As Object, e As EventArgs)
      If Me.lastHighlightPictureIndex = -1 Then Return
      Using g As Graphics = Me.mainPanel.CreateGraphics
        Dim frame As Bitmap = Me.pictures(Me.lastHighlightPictureIndex)
        If frame IsNot Nothing Then
          Using pen As New Pen(CurrentTheme.Colors.InputPanel.Default.BackColor)
            g.DrawRectangle(pen, New Rectangle(Display.DpiScaledPx(6) + ((Me.lastHighlightPictureIndex Mod 5) * Me.px136 + (Me.px130 - frame.Width) \ 2) - 1, Display.DpiScaledPx(6) + ((Me.lastHighlightPictureIndex \ 5) * Me.px150 + (Me.px130 - frame.Height) \ 2) - 1, frame.Width + 1, frame.Height + 1))
          End Using
        End If
      End Using
      Me.lastHighlightPictureIndex = -1
    End Sub

    Private Sub mainPanel_MouseClick(sender As Object, e As MouseEventArgs)
      Dim i As Integer
      ' Same hit test as GetPictureIndex.
      If e.Location.X Mod Me.px136 >= Display.DpiScaledPx(6) AndAlso e.Location.Y Mod Me.px150 >= Display.DpiScaledPx(6) AndAlso e.Location.Y Mod Me.px150 <= Me.px136 Then
        i = ((e.Location.Y - Display.DpiScaledPx(6)) \ Me.px150) * 5 + (e.Location.X - Display.DpiScaledPx(6)) \ Me.px136
        If i > 14 Then
          i = -1
        End If
      Else
        i = -1
      End If

      If i = -1 OrElse Me.pictures(i) Is Nothing Then Return

      ' Blocks input while the full-size image downloads on the UI thread.
      Me.Cursor = Cursors.WaitCursor
      Me.prompt.Text = Localisation.GetTranslation("Art.msg.Downpic", "Downloading picture...")
      Me.closeButton.Enabled = False
      Me.Update()
      Try
        ' On success the bitmap stays in ClickedImage for the caller and the dialog closes with
        ' OK; a failure restores the prompt and controls, then shows an error.
        Me.ClickedImage = ImagingHelper.GetBitmap(DownloadManager.DownloadData(Me.pictureLinks(i).SourceUrl))
        Me.DialogResult = DialogResult.OK
        Me.Close()
      Catch
        Me.prompt.Text = Localisation.GetTranslation("Art.msg.Selpic", "Select a picture by clicking on it")
        Me.closeButton.Enabled = True
        Me.Cursor = Cursors.Default
        ConfirmationDialog.ShowError(Localisation.GetTranslation("Art.msg.UndoImage", "Unable to download the original image"))
      End Try
    End Sub

    Private Sub closeButton_Click(sender As Object, e As EventArgs)
      ' Closes with Cancel, leaving ClickedImage empty.
      Me.DialogResult = DialogResult.Cancel
      Me.Close()
    End Sub

  End Class

#End Region

End Class
