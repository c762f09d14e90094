''' <summary>
''' Lets the user choose which tag fields auto-tagging may fill, with one check box per field code
''' laid out in a three-column grid. The caller builds the dialog and then calls Load with its own
''' list of tag codes. The boxes start from that list, and the dialog keeps a reference to the list.
''' Pressing Update clears that same list and refills it from the boxes, so after an OK result the
''' caller reads the choice from the list it passed in. The select button ticks or clears every
''' enabled box, and ticking Album also ticks disc and track number.
''' </summary>
Friend NotInheritable Class AutoTagFieldsDialog
   Inherits Controls.Form

   ''' <summary>
   ''' This is the caller's list, set by Load and rewritten in place by actionButton_Click. Load
   ''' must run before Update is pressed, because nothing else assigns it.
   ''' </summary>
   Private fields As List(Of Media.TagCode)

   Private ReadOnly mainPanel As New Controls.Panel
   Private ReadOnly artist As New Controls.CheckBox
   Private ReadOnly trackTitle As New Controls.CheckBox
   Private ReadOnly album As New Controls.CheckBox
   Private ReadOnly year As New Controls.CheckBox
   Private ReadOnly genre As New Controls.CheckBox
   Private ReadOnly albumArtist As New Controls.CheckBox
   Private ReadOnly publisher As New Controls.CheckBox
   Private ReadOnly composer As New Controls.CheckBox
   Private ReadOnly trackNo As New Controls.CheckBox
   Private ReadOnly trackCount As New Controls.CheckBox
   Private ReadOnly discCount As New Controls.CheckBox
   Private ReadOnly discNo As New Controls.CheckBox
   Private ReadOnly artwork As New Controls.CheckBox
   Private ReadOnly lyrics As New Controls.CheckBox

   Private ReadOnly selectButton As New Controls.Button
   Private ReadOnly actionButton As New Controls.Button
   Private ReadOnly closeButton As New Controls.Button

   Public Sub New(location As Point)
      SuspendLayout()

      ' The boxes sit in three columns at x 26, 138 and 242, with rows 19 pixels apart from y 19
      ' to y 95. The three buttons share one row at y 127.
      selectButton.Bounds = New Rectangle(26, 127, 84, 21)
      selectButton.Name = "selectButton"
      selectButton.Padding = New Padding(0)
      selectButton.Text = Localisation.GetTranslation("Sys.btn.85BA4697", "Select All")

      album.Location = New Point(26, 19)
      album.TabIndex = 1
      album.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Album)

      albumArtist.Location = New Point(26, 38)
      albumArtist.TabIndex = 2
      albumArtist.Text = Media.Fields.GetDisplayTitle(Media.TagCode.AlbumArtist)

      artist.Location = New Point(26, 57)
      artist.TabIndex = 3
      artist.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Artist)

      artwork.Location = New Point(26, 76)
      artwork.TabIndex = 4
      artwork.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Artwork)

      composer.Location = New Point(26, 95)
      composer.TabIndex = 5
      composer.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Composer)

      discNo.Location = New Point(138, 19)
      discNo.TabIndex = 6
      discNo.Text = Media.Fields.GetDisplayTitle(Media.TagCode.DiscNo)

      discCount.Location = New Point(138, 38)
      discCount.Size = New Size(74, 15)
      discCount.TabIndex = 7
      discCount.Text = Media.Fields.GetDisplayTitle(Media.TagCode.DiscCount)

      genre.Location = New Point(138, 57)
      genre.TabIndex = 8
      genre.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Genre)

      lyrics.Location = New Point(138, 76)
      lyrics.TabIndex = 9
      lyrics.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Lyrics)

      publisher.Location = New Point(138, 95)
      publisher.TabIndex = 10
      publisher.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Publisher)

      trackTitle.Location = New Point(242, 19)
      trackTitle.TabIndex = 11
      trackTitle.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Title)

      trackNo.Location = New Point(242, 38)
      trackNo.TabIndex = 12
      trackNo.Text = Media.Fields.GetDisplayTitle(Media.TagCode.TrackNo)

      trackCount.Location = New Point(242, 57)
      trackCount.TabIndex = 13
      trackCount.Text = Media.Fields.GetDisplayTitle(Media.TagCode.TrackCount)

      year.Location = New Point(242, 76)
      year.TabIndex = 14
      year.Text = Media.Fields.GetDisplayTitle(Media.TagCode.Year)

      actionButton.Bounds = New Rectangle(229, 127, 75, 21)
      actionButton.Name = "actionButton"
      actionButton.Padding = New Padding(0)
      actionButton.Text = Localisation.GetTranslation("Main.btn.Update", "Update")

      closeButton.Bounds = New Rectangle(313, 127, 75, 21)
      closeButton.DialogResult = DialogResult.Cancel
      closeButton.Name = "closeButton"
      closeButton.Text = Localisation.CloseValue

      mainPanel.Size = New Size(414, 166)
      mainPanel.ShowBorders = True
      ' selectButton_Click walks this collection, so a check box must be added here to be covered
      ' by Select All and Select None.
      mainPanel.Controls.AddRange(
               New Control() {selectButton, lyrics, artwork, discCount, discNo, trackCount, trackNo, publisher,
                              composer, albumArtist, year, genre, album, trackTitle, artist, actionButton, closeButton})
      Localisation.SetTranslatedValues("tTagF", Me, Controls)
      ' Scaling happens before SetClientSize, so the form's client area is sized to the panel's
      ' scaled dimensions.
      mainPanel.ScaleToFont()

      mainPanel.Location = SetClientSize(mainPanel.Size)
      Controls.Add(mainPanel)

      Text = Localisation.GetTranslation("tTagF.frm.4A79D421", "Auto-Tag Fields")
      ' Enter runs Update and Escape runs the close button. The close button's DialogResult of
      ' Cancel is what the caller sees unless Update sets OK.
      AcceptButton = actionButton
      CancelButton = closeButton
      SetBoundedLocation(Me, location, True)
      ResumeLayout()

      ' Album is the only box with a click handler. The other boxes just hold their state until
      ' Update reads them.
      AddHandler album.Click, AddressOf album_Click
      AddHandler selectButton.Click, AddressOf selectButton_Click
      AddHandler actionButton.Click, AddressOf actionButton_Click
      AddHandler closeButton.Click, AddressOf closeButton_Click
   End Sub

   ''' <summary>
   ''' Ticks the box for each code in the list. Codes that have no box fall through the Select Case
   ''' and are ignored, and the order of the list does not matter.
   ''' </summary>
   Public Sub Load(fields As List(Of Media.TagCode), enabledLyrics As Boolean)
      Me.fields = fields

      For Each field In fields
         Select Case field
            Case Media.TagCode.Artist
               artist.Checked = True
            Case Media.TagCode.Title
               trackTitle.Checked = True
            Case Media.TagCode.Album
               album.Checked = True
            Case Media.TagCode.Year
               year.Checked = True
            Case Media.TagCode.Genre
               genre.Checked = True
            Case Media.TagCode.AlbumArtist
               albumArtist.Checked = True
            Case Media.TagCode.Publisher
               publisher.Checked = True
            Case Media.TagCode.Composer
               composer.Checked = True
            Case Media.TagCode.TrackNo
               trackNo.Checked = True
            Case Media.TagCode.TrackCount
               trackCount.Checked = True
            Case Media.TagCode.DiscNo
               discNo.Checked = True
            Case Media.TagCode.DiscCount
               discCount.Checked = True
            Case Media.TagCode.HasLyrics
               lyrics.Checked = True
            Case Media.TagCode.Artwork
               artwork.Checked = True
         End Select
      Next

      ' With lyrics disabled, the box is cleared and locked. Select All then skips it, and Update
      ' never adds HasLyrics.
      If Not enabledLyrics Then
         lyrics.Checked = False
         lyrics.Enabled = False
      End If

      ' A list of 14 codes is taken to mean all 14 boxes are ticked, so the toggle starts in its
      ' Select None state.
      If fields.Count = 14 Then
         selectButton.Text = Localisation.GetTranslation("tTagF.msg.SeNo", "Select None")
      End If
   End Sub

   ''' <summary>
   ''' Ticking Album also ticks disc number and track number. Unticking Album leaves those two as
   ''' they are.
   ''' </summary>
   Private Sub album_Click(sender As Object, e As EventArgs)
      If album.Checked Then
         discNo.Checked = True
         trackNo.Checked = True
      End If
   End Sub

   Private Sub selectButton_Click(sender As Object, e As EventArgs)
      Dim check As Boolean

      ' The current caption decides the direction. If it reads the translated Select None, the
      ' boxes are cleared and the caption flips to Select All; otherwise they are ticked and the
      ' caption flips the other way.
      If selectButton.Text = Localisation.GetTranslation("tTagF.msg.SeNo", "Select None") Then
         check = False
         selectButton.Text = Localisation.GetTranslation("tTagF.btn.24144E7B", "Select All")
      Else
         check = True
         selectButton.Text = Localisation.GetTranslation("tTagF.msg.SeNo", "Select None")
      End If

      ' Disabled boxes keep their state, for example lyrics after Load with lyrics turned off.
      For Each ctrl As Control In mainPanel.Controls
         If TypeOf ctrl Is Controls.CheckBox AndAlso
            ctrl.Enabled Then
            DirectCast(ctrl, Controls.CheckBox).Checked = check
         End If
      Next
   End Sub

   Private Sub actionButton_Click(sender As Object, e As EventArgs)
      ' The list is rebuilt from scratch in a fixed order, whatever order Load received. For
      ' example, Load with Album then Artist, left unchanged, yields Artist then Album.
      fields.Clear()

      If artist.Checked Then
         fields.Add(Media.TagCode.Artist)
      End If
      If trackTitle.Checked Then
         fields.Add(Media.TagCode.Title)
      End If
      If album.Checked Then
         fields.Add(Media.TagCode.Album)
      End If
      If year.Checked Then
         fields.Add(Media.TagCode.Year)
      End If
      If genre.Checked Then
         fields.Add(Media.TagCode.Genre)
      End If
      If albumArtist.Checked Then
         fields.Add(Media.TagCode.AlbumArtist)
      End If
      If publisher.Checked Then
         fields.Add(Media.TagCode.Publisher)
      End If
      If composer.Checked Then
         fields.Add(Media.TagCode.Composer)
      End If
      If trackNo.Checked Then
         fields.Add(Media.TagCode.TrackNo)
      End If
      If trackCount.Checked Then
         fields.Add(Media.TagCode.TrackCount)
      End If
      If discNo.Checked Then
         fields.Add(Media.TagCode.DiscNo)
      End If
      If discCount.Checked Then
         fields.Add(Media.TagCode.DiscCount)
      End If
      If lyrics.Checked Then
         fields.Add(Media.TagCode.HasLyrics)
      End If
      If artwork.Checked Then
         fields.Add(Media.TagCode.Artwork)
      End If

      ' Setting OK before Close lets the caller tell Update apart from the close button, which
      ' reports Cancel.
      DialogResult = DialogResult.OK
      Close()
   End Sub

   Private Sub closeButton_Click(sender As Object, e As EventArgs)
      Close()
   End Sub
End Class
