' Builds and manages the tag editor's artwork panels, one stacked panel per picture plus a
' trailing empty "Add" panel, and also sets up, activates, resets and disposes the lyrics tab.
' Each artwork panel's Tag holds its index into workingPictures. A Tag equal to the list count
' marks the empty Add slot, and handlers use that to ignore edits on it. Edits flow from control
' handlers into workingPictures, and SynchroniseWorkingArtwork then copies the picture properties
' into workingFile.Artwork, while IsDirty and the per-field check boxes record what was touched.
' Adding or replacing a picture goes from SetSaveImageInformation to SetSavePictureInformation,
' which runs the save prompt and then appends or replaces the list entry. Lyrics controls are
' prepared once, kept aside in an array and attached to the tab only on first activation.
Imports MusicBee.Controls
Imports MusicBee.Media
Imports System.Threading

Partial Friend NotInheritable Class TagEditorPanel
   Inherits DesignerPanel

#Region "FIELDS"

   ''' <summary>
   ''' The file being edited as first loaded. Its folder is the starting folder for the Add dialog
   ''' and the default path of each picture box's context menu.
   ''' </summary>
   Private originalFile As MediaFile

   ''' <summary>
   ''' Linked picture files the user agreed to delete while removing pictures. It also lets a repeat
   ''' delete of an already queued organised copy skip the prompt.
   ''' </summary>
   Private ReadOnly deletePictureUrls As List(Of Url)
   ''' <summary>
   ''' Set when the user keeps an organised-copy file but removes the picture that linked to it. It
   ''' is cleared again when a newly saved picture links to an organised copy.
   ''' </summary>
   Private organisedPictureDereferenced As Boolean

   ''' <summary>
   ''' Decides the width of each artwork panel's divider line: content-pane docking follows this
   ''' panel's width, and any other docking uses a fixed font-scaled width.
   ''' </summary>
   Private Shadows ReadOnly dock As WindowDock
   Private ReadOnly lyricsTab As TabPage

   ''' <summary>
   ''' Lyrics controls prepared by InitialiseLyricsTab but not yet added to the tab. It becomes
   ''' Nothing once ActivateLyricsTab has attached them.
   ''' </summary>
   Private lyricsTabControls As Win32Control()
   Private lyricsPanelLoaded As Boolean
   Private lyricsFromFileLoaded As Boolean
   Private ReadOnly lyricistLabel As CheckBox
   Private ReadOnly lyricistField As TextBox
   Private ReadOnly showUnsynchronisedLyrics As RadioButton
   Private ReadOnly showSynchronisedLyrics As RadioButton
   Private ReadOnly lyricsLabel As CheckBox
   Private ReadOnly lyricsField As TextBox
   Private ReadOnly markNoLyrics As CheckBox
   Private ReadOnly lyricsSearchButton As Button
   Private markNoLyricsClicked As Boolean
   Private lyricsClicked As Boolean
   ''' <summary>
   ''' Background lyrics lookup, which DisposeLyricsTab aborts if it is still running.
   ''' </summary>
   Private lyricsRetrievalThread As Thread

#End Region

#Region "TAGS: PICTURES"

   Private Shared ReadOnly fontDeltaCenterHeight As Integer

   ''' <summary>
   ''' Adds one artwork panel below the existing ones, either for pictureItem or, when pictureItem
   ''' is Nothing, as an empty Add slot. A pooled panel from freeArtworkTabs is reused when one
   ''' exists; otherwise a new one is built, and in both cases the layout and contents below are
   ''' reapplied. The panel's Tag gets the current pictureCounter, which the handlers treat as the
   ''' picture's index in workingPictures.
   ''' </summary>
   Private Sub AddPicture(pictureItem As Picture)
      Dim picturePanel As DesignerPanel
      Dim pictureView As PictureBox
      Dim pbContextMenu As PictureBoxContextMenu
      Dim pictureLabel As CheckBox
      Dim pictureCategoryLabel As CheckBox
      Dim pictureCategoryBox As ComboBox
      Dim pictureCommentsLabel As CheckBox
      Dim pictureComments As TextBox
      Dim pictureCheck As CheckBox
      Dim pictureLine As Line
      Dim actionButton As Button
      Dim saveToButton As Button

      ' Panels are built new only when the pool is empty. Every control gets a fixed name because
      ' reused panels and all the handlers look controls up by name.
      If freeArtworkTabs.Count = 0 Then
         picturePanel = New DesignerPanel

         pictureView = New PictureBox
         pictureView.Name = "picture"
         pictureView.AllowShowFullPicture = True
         pictureView.AllowDrop = True
         pictureView.SizeMode = PictureBoxSizeMode.Zoom
         DirectCast(pictureView, Control).TabStop = False
         pictureView.Text = defaultArtworkMessage
         AddHandler pictureView.OriginalPictureRequested, AddressOf picture_OriginalPictureRequested

         pbContextMenu = New PictureBoxContextMenu(pictureView, AddressOf artworkContextMenu_SearchBegin, AddressOf artworkContextMenu_SearchComplete, pictureView)
         pictureView.ContextMenuStrip = pbContextMenu

         AddHandler pictureView.PictureChanging, AddressOf picture_PictureChanging

         pictureLabel = New CheckBox(True)
         pictureLabel.Location = New Point(10, 8 - fontDeltaCenterHeight \ 3)
         pictureLabel.CheckVisible = True
         pictureLabel.Name = "pictureLabel"
         pictureLabel.Text = Localisation.GetTranslation("Tag.ctl.artwork:", "artwork:")
         AddHandler pictureLabel.Click, AddressOf pictureLabel_Click

         pictureCategoryLabel = New CheckBox(False)
         pictureCategoryLabel.Location = New Point(Display.GetDpiScaledWidth(183), 8 - fontDeltaCenterHeight \ 3)
         pictureCategoryLabel.Name = "pictureCategoryLabel"
         pictureCategoryLabel.Text = Localisation.GetTranslation("Tag.ctl.pity", "picture type:")
         errorProvider.SetIconAlignment(pictureCategoryLabel, ErrorIconAlignment.TopRight)

         pictureCategoryBox = New ComboBox
         pictureCategoryBox.DropDownStyle = ComboBoxStyle.DropDownList
         pictureCategoryBox.Bounds = New Rectangle(Display.GetDpiScaledWidth(183), pictureCategoryLabel.Bottom + Display.DpiScaledPx(1), Display.GetFontScaledWidth(200), Display.DefaultFontHeight + Display.DpiScaledPx(6))
         pictureCategoryBox.MaxDropDownItems = 16
         pictureCategoryBox.Name = "pictureCategory"
         ' Each panel takes four tab positions, so panel n's category box gets 4n+1. For example,
         ' the third panel (counter 2) gets 9.
         pictureCategoryBox.TabIndex = pictureCounter * 4 + 1

         pictureCategoryBox.BeginUpdate()
         For Each category As EnumInfo In pictureCategories
            pictureCategoryBox.AddItem(category)
         Next
         pictureCategoryBox.EndUpdate()

         pictureCommentsLabel = New CheckBox(False)
         pictureCommentsLabel.Location = New Point(Display.GetDpiScaledWidth(183), pictureCategoryBox.Bottom + Display.DpiScaledPx(5))
         pictureCommentsLabel.Name = "pictureCommentsLabel"
         pictureCommentsLabel.Text = Localisation.GetTranslation("Tag.ctl.comments:", "comments:")

         pictureComments = New TextBox
         pictureComments.Name = "pictureComments"
         pictureComments.MultiLine = True
         pictureComments.Bounds = New Rectangle(Display.GetDpiScaledWidth(183), pictureCommentsLabel.Bottom + Display.DpiScaledPx(1), Display.GetFontScaledWidth(200), Display.DefaultFontHeight * 3 + Display.DpiScaledPx(6))
         AddHandler pictureComments.Leave, AddressOf pictureComments_Leave

         pictureCheck = New CheckBox
         pictureCheck.Name = "primaryCheckBox"
         pictureCheck.Text = Localisation.GetTranslation("Tag.ctl.prpi", "primary picture")
         pictureCheck.TabStop = False
         AddHandler pictureCheck.Click, AddressOf picturePrimaryCheck_Click

         pictureLine = New Line
         ' The theme's faint-line colour is applied only when it is set; otherwise the line keeps
         ' its default colour.
         If Not [Settings].CurrentTheme.Colors.TagEditorFaintLine.IsEmpty Then
            pictureLine.Colors.Default.BackColor = [Settings].CurrentTheme.Colors.TagEditorFaintLine
         End If
         pictureLine.Name = "pictureLine"

         actionButton = New Button()
         actionButton.Font = Fonts.Small
         actionButton.Bounds = New Rectangle(pictureCategoryBox.Right + Display.DpiScaledPx(32), Display.DpiScaledPx(32 - 22), Display.GetFontScaledWidth(70), Button.DefaultHeight)
         actionButton.Name = "actionButton"
         actionButton.Padding = New Padding(0)
         AddHandler actionButton.Click, AddressOf actionPictureButton_click

         saveToButton = New Button()
         saveToButton.Font = Fonts.Small
         saveToButton.Bounds = New Rectangle(pictureCategoryBox.Right + Display.DpiScaledPx(32), actionButton.Bottom + Display.DpiScaledPx(1), Display.GetFontScaledWidth(70), Button.DefaultHeight)
         saveToButton.Name = "saveToButton"
         saveToButton.Padding = New Padding(0)
         saveToButton.Text = Localisation.GetTranslation("Tag.btn.SaTo", "Save To...")
         AddHandler saveToButton.Click, AddressOf saveToPictureButton_click

         picturePanel.Controls.AddRange(New Control() {pictureView, pictureLabel, pictureCategoryBox, pictureCategoryLabel, pictureComments, pictureCommentsLabel, pictureCheck, pictureLine, actionButton, saveToButton})
         If isMultiFile Then
            picturePanel.Controls.Add(pictureLabel)
         End If
         AddHandler pictureCategoryBox.SelectedIndexChanged, AddressOf pictureCategory_SelectedIndexChanged

         Win32Control.Initialise(picturePanel)
      Else
         ' Takes the last pooled panel so that RemoveAt does not shift the remaining entries.
         picturePanel = freeArtworkTabs(freeArtworkTabs.Count - 1)
         freeArtworkTabs.RemoveAt(freeArtworkTabs.Count - 1)

         pictureView = DirectCast(picturePanel.Controls("picture"), PictureBox)
         pbContextMenu = DirectCast(pictureView.ContextMenuStrip, PictureBoxContextMenu)

         pictureLabel = DirectCast(picturePanel.Controls("pictureLabel"), CheckBox)
         pictureCategoryLabel = DirectCast(picturePanel.Controls("pictureCategoryLabel"), CheckBox)
         pictureCategoryBox = DirectCast(picturePanel.Controls("pictureCategory"), ComboBox)
         pictureCommentsLabel = DirectCast(picturePanel.Controls("pictureCommentsLabel"), CheckBox)
         pictureComments = DirectCast(picturePanel.Controls("pictureComments"), TextBox)
         pictureCheck = DirectCast(picturePanel.Controls("primaryCheckBox"), CheckBox)
         pictureLine = DirectCast(picturePanel.Controls("pictureLine"), Line)
         actionButton = DirectCast(picturePanel.Controls("actionButton"), Button)
         saveToButton = DirectCast(picturePanel.Controls("saveToButton"), Button)
      End If

      ' A reused panel keeps its old context menu, so the default path is refreshed for the
      ' current file on both paths.
      pbContextMenu.DefaultPicturePath = originalFile.Url.FolderPath

      picturePanel.SuspendLayout()
      ' Stacks the panel under the existing ones. Its top is the existing panel count times the
      ' panel height, minus the scroll offset so the panel lands correctly when the list is
      ' scrolled; for example, three panels 200 high scrolled by 150 place it at 450. The width
      ' leaves room for the vertical scroll bar.
      picturePanel.Bounds = New Rectangle(0, artworkPanel.Controls.Count * artworkPanelHeight - artworkPanel.VerticalScrollPosition, artworkPanel.Width - [Settings].GuiSettings.VerticalScrollBarWidth, artworkPanelHeight)

      ' The new panel starts as primary unless some existing panel's primary check box is enabled.
      Dim newTabSetPrimary As Boolean = True

      For Each tabPanel As Control In artworkPanel.Controls
         If tabPanel.Controls("primaryCheckBox").Enabled Then
            newTabSetPrimary = False
            Exit For
         End If
      Next

      ' This is the extra width DPI scaling adds to 135. For example, if 135 scales to 202, the
      ' delta is 67 and the picture is 217 x 217.
      Dim pictureSizeDelta As Integer = Display.GetDpiScaledWidth(135) - 135
      Dim newPictureBounds As New Rectangle(10, 10, 150 + pictureSizeDelta, 150 + pictureSizeDelta)
      ' In multi-file mode the picture moves down and shrinks by one font height on both sides, so
      ' it stays square and sits below the artwork check box that is shown only in that mode.
      If isMultiFile Then
         newPictureBounds.Y += Display.DefaultFontHeight
         newPictureBounds.Width -= Display.DefaultFontHeight
         newPictureBounds.Height -= Display.DefaultFontHeight
      End If
      pictureView.Bounds = newPictureBounds

      ' Places the primary check box under the comments, then pushes it down if needed so its
      ' bottom sits one pixel above the picture's bottom. For example, with a picture bottom of
      ' 160 and a check box bottom of 140, the box moves down 19.
      pictureCheck.Location = New Point(Display.GetDpiScaledWidth(183), pictureComments.Bottom + 8)
      If pictureCheck.Bottom < pictureView.Bottom Then
         pictureCheck.Top += pictureView.Bottom - pictureCheck.Bottom - 1
      End If

      If dock = WindowDock.ContentPane Then
         pictureLine.Bounds = New Rectangle(10, picturePanel.Height - 3, Me.Width - 35, 1)
      Else
         pictureLine.Bounds = New Rectangle(10, picturePanel.Height - 3, Display.GetFontScaledWidth(490), 1)
      End If

      ' The check boxes act as per-field changed marks: the artwork one copies the shared flag,
      ' the category and comment ones start clear, and the primary box follows the rule worked out
      ' above.
      pictureLabel.Visible = isMultiFile
      pictureLabel.Checked = artworkChanged
      pictureCategoryLabel.Checked = False
      pictureCommentsLabel.Checked = False
      pictureCheck.Checked = newTabSetPrimary

      ' An empty slot shows no picture, no category and an Add button. Its primary check box is
      ' shown only when it is the very first panel.
      If pictureItem Is Nothing Then
         pictureView.ToolTipText = ""
         pictureCategoryBox.SelectedIndex = -1
         pictureCheck.Visible = artworkPanel.Controls.Count = 0
         pictureComments.Text = ""
         pictureLine.Visible = False
         actionButton.Text = Localisation.GetTranslation("Tag.btn.Add", "Add")
         saveToButton.Visible = False
      Else
         pictureView.Load(pictureItem.Data)
         Dim pictureSize As Size = pictureItem.GetSize(False)
         ' The size is shown in whole kilobytes rounded down, so 150000 bytes shows as 146 KB.
         pictureView.ToolTipText = pictureSize.Width & "x" & pictureSize.Height & "  [" & pictureItem.MimeType & "]" & Environment.NewLine & (pictureItem.Data.Length \ 1024).ToString & " KB"

         pictureCategoryBox.Text = Picture.GetPictureCategoryName(pictureItem.Properties.Category)
         pictureComments.Text = pictureItem.Properties.Comments

         pictureCheck.Visible = True
         pictureLine.Visible = True

         actionButton.Text = Localisation.GetTranslation("Tag.btn.Delete", "Delete")
         saveToButton.Visible = True
      End If
      ' The panel is added before the counter moves on, so the next panel's Tag is one higher.
      artworkPanel.Controls.Add(picturePanel)
      picturePanel.Tag = Me.pictureCounter
      Me.pictureCounter += 1
      picturePanel.ResumeLayout(False)
   End Sub

   ''' <summary>
   ''' Rebuilds workingFile.Artwork from workingPictures in list order. After this call, an artwork
   ''' index and a list index name the same picture, and that includes blanked entries.
   ''' </summary>
   Private Sub SynchroniseWorkingArtwork()
      Me.workingFile.Artwork.Clear()
      For index As Integer = 0 To Me.workingPictures.Count - 1
         Me.workingFile.Artwork.Add(Me.workingPictures(index).Properties)
      Next
   End Sub

   ''' <summary>
   ''' Puts pictureItem in the primary slot, appending when that slot is the empty Add position and
   ''' replacing the entry otherwise. It then shows the picture on the panel whose Tag equals the
   ''' primary index. Such a panel must exist, because the lookup result is used without a Nothing
   ''' check.
   ''' </summary>
   Private Sub SetArtworkPrimaryPicture(pictureItem As Picture)
      If Me.artworkPrimaryPictureIndex = Me.workingPictures.Count Then
         Me.workingPictures.Add(pictureItem)
         Me.workingFile.Artwork.Add(pictureItem.Properties)
      Else
         Me.workingPictures(Me.artworkPrimaryPictureIndex) = pictureItem
         Me.workingFile.Artwork.Update(Me.artworkPrimaryPictureIndex, pictureItem.Properties)
      End If
      Me.artworkPrimaryPicture = pictureItem

      Dim tabPanel As Control = Nothing
      For Each actionPanel As Control In Me.artworkPanel.Controls
         If CInt(actionPanel.Tag) = Me.artworkPrimaryPictureIndex Then
            tabPanel = actionPanel
            Exit For
         End If
      Next

      CType(tabPanel.Controls("picture"), PictureBox).Load(pictureItem)
      Dim pictureCategoryBox As ComboBox = DirectCast(tabPanel.Controls("pictureCategory"), ComboBox)
      Dim category As String = Picture.GetPictureCategoryName(pictureItem.Properties.Category)
      If pictureCategoryBox.Text <> category Then
         pictureCategoryBox.Text = category
      End If

      Dim primaryCheckBox As CheckBox = DirectCast(tabPanel.Controls("primaryCheckBox"), CheckBox)
      If Not primaryCheckBox.Checked Then
         primaryCheckBox.Checked = True
      End If
   End Sub

   ''' <summary>
   ''' An unselected combo (index -1) maps to Unknown rather than reading a missing item.
   ''' </summary>
   Private Function GetPictureCategory(combo As ComboBox) As PictureCategory
      If combo.SelectedIndex = -1 Then
         Return PictureCategory.Unknown
      End If
      Return DirectCast(DirectCast(combo.SelectedItem, EnumInfo).Value, PictureCategory)
   End Function

   ''' <summary>
   ''' Records whether artwork was edited. In multi-file mode, every panel's artwork check box and
   ''' the primary one are set to match, so they all show the same state. The method always finishes
   ''' by resynchronising workingFile.Artwork.
   ''' </summary>
   Private Sub SetArtworkChanged(changed As Boolean)
      Me.artworkChanged = changed
      If Me.isMultiFile Then
         For Each tabPanel As Control In Me.artworkPanel.Controls
            CType(tabPanel.Controls("pictureLabel"), CheckBox).Checked = changed
         Next
         Me.primaryPictureLabel.Checked = changed
      End If
      SynchroniseWorkingArtwork()
   End Sub

   Private Sub pictureLabel_Click(sender As Object, e As EventArgs)
      ' Is called if multipicture check box is selected or deselected, takes the value and sets the others.
      Me.SetArtworkChanged(DirectCast(sender, CheckBox).Checked)
   End Sub

   ''' <summary>
   ''' Runs before the picture box takes a new picture. If there is no image data, the change goes
   ''' ahead untouched. Otherwise it must pass the save prompt, and cancelling there cancels the
   ''' change so the box keeps its old picture.
   ''' </summary>
   Private Sub picture_PictureChanging(sender As Object, e As PictureChangingEventArgs)
      If e.SourceArtwork Is Nothing OrElse e.SourceArtwork.ImageData.Value Is Nothing Then
         Return
      End If

      Dim artPanel As Control = DirectCast(sender, PictureBox).Parent
      If Not Me.SetSaveImageInformation(artPanel, e.SourceArtwork.ImageData, e.SourceUrl, e.SourceArtwork) Then
         e.Cancel = True
      Else
         Me.SetArtworkChanged(True)
      End If
   End Sub

   ''' <summary>
   ''' Ignored on the empty Add slot, whose Tag is not below the list count, because there is no
   ''' picture to update. Otherwise it stores the category and ticks the panel's category label as
   ''' edited.
   ''' </summary>
   Private Sub pictureCategory_SelectedIndexChanged(sender As Object, e As EventArgs)
      Dim combo As ComboBox = DirectCast(sender, ComboBox)
      Dim tabPanel As Control = combo.Parent
      Dim index As Integer = DirectCast(tabPanel.Tag, Integer)
      If index >= Me.workingPictures.Count Then
         Return
      End If
      Me.IsDirty = True
      Me.workingPictures(index).Properties.Category = Me.GetPictureCategory(combo)
      CType(tabPanel.Controls("pictureCategoryLabel"), CheckBox).Checked = True
      Me.SetArtworkChanged(True)
   End Sub

   ''' <summary>
   ''' Only edits made by the user count, and programmatic text changes are ignored. Trailing
   ''' whitespace is trimmed before storing, and the track picture's tooltip is refreshed when this
   ''' is the primary picture.
   ''' </summary>
   Private Sub pictureComments_Leave(sender As Object, e As TextChangedEventArgs)
      If Not e(TextChangeSource.User) Then
         Return
      End If

      Dim commentBox As TextBox = DirectCast(sender, TextBox)
      Dim tabPanel As Control = commentBox.Parent
      Dim index As Integer = CInt(tabPanel.Tag)
      If index >= Me.workingPictures.Count Then
         Return
      End If
      Me.IsDirty = True
      Dim pictureItem As Picture = Me.workingPictures(index)
      pictureItem.Properties.Comments = commentBox.Text.TrimEnd()
      If index = Me.artworkPrimaryPictureIndex Then
         Me.SetTrackPictureToolTip(pictureItem)
      End If
      CType(tabPanel.Controls("pictureCommentsLabel"), CheckBox).Checked = True
      Me.SetArtworkChanged(True)
   End Sub

   ''' <summary>
   ''' Keeps exactly one primary box checked. A click always leaves the clicked box checked, even
   ''' when the click tried to uncheck it, and clears the box on every other panel. The primary
   ''' index, picture and panel then point at this one, and the track picture is refreshed.
   ''' </summary>
   Private Sub picturePrimaryCheck_Click(sender As Object, e As EventArgs)
      Dim cb As CheckBox = DirectCast(sender, CheckBox)
      ' With no pictures the empty Add tab is already the primary one: nothing changes.
      If CInt(cb.Parent.Tag) >= Me.workingPictures.Count Then
         cb.Checked = True
         Return
      End If
      Me.IsDirty = True

      Me.primaryPicturePanel = cb.Parent
      cb.Checked = True
      For Each tabPanel As Control In Me.artworkPanel.Controls
         If tabPanel IsNot Me.primaryPicturePanel Then
            Dim panelCheck As CheckBox = DirectCast(tabPanel.Controls("primaryCheckBox"), CheckBox)
            If panelCheck.Checked Then
               panelCheck.Checked = False
            End If
         End If
      Next

      Me.artworkPrimaryPictureIndex = DirectCast(Me.primaryPicturePanel.Tag, Integer)
      Me.artworkPrimaryPicture = Me.workingPictures(Me.artworkPrimaryPictureIndex)
      Me.SetTrackPicture(Me.artworkPrimaryPicture)
      Me.primaryPictureLabel.Checked = True
      Me.SetArtworkChanged(True)
   End Sub

   ''' <summary>
   ''' The button's label decides the action: "Add" opens a file picker, and any other label deletes
   ''' this panel's picture.
   ''' </summary>
   Private Sub actionPictureButton_click(sender As Object, e As EventArgs)
      Dim actionButton As Button = DirectCast(sender, Button)
      Dim tabPanel As Control = actionButton.Parent

      If actionButton.Text = Localisation.GetTranslation("Tag.btn.Add", "Add") Then
         Using fileDialog As New OpenFileDialog
            fileDialog.Filter = "All image files (*.gif, *.jpg, *.jpeg, *.jpe, *.png)|*.gif;*.jpg;*.jpeg;*.jpe;*.png"
            fileDialog.InitialDirectory = CStr(Me.originalFile.Url.FolderPath)
            If fileDialog.ShowDialog(Me) = DialogResult.OK Then
               Dim fileUrl As New Url(fileDialog.FileName)
               Dim imageData As BufferedData = ImagingHelper.GetData(fileUrl)

               ' The picture box loads the file only once the save prompt has been accepted;
               ' cancelling leaves the panel empty.
               If Me.SetSaveImageInformation(tabPanel, imageData, fileUrl, Nothing) Then
                  CType(tabPanel.Controls("picture"), PictureBox).Load(imageData)
               End If
            End If
         End Using
      Else
         Dim pictureIndex As Integer = CInt(tabPanel.Tag)
         Dim pictureItem As Picture = Me.workingPictures(pictureIndex)
         ' The delete prompt is skipped only when the picture links to an organised copy whose
         ' file is already queued for deletion. Every other case asks the user.
         If Not deletePictureUrls.Contains(pictureItem.Properties.LinkedFileUrl) OrElse (pictureItem.Properties.Locations And PictureLocations.LinkToOrganisedCopy) <> PictureLocations.LinkToOrganisedCopy Then
            Dim answer As DialogResult = ArtworkHelper.QueryDeletePictureFile(Me.workingFile, pictureItem)
            If answer = DialogResult.Cancel Then
               Return
            ElseIf answer = DialogResult.Yes Then
               ' "Yes" queues the linked file, or the folder thumbnail file when the picture is
               ' stored as one. "No" on an organised copy records that the file was kept but is no
               ' longer referenced.
               If ((pictureItem.Properties.Locations And PictureLocations.FolderThumb) <> PictureLocations.FolderThumb) Then
                  Me.deletePictureUrls.Add(pictureItem.Properties.LinkedFileUrl)
               Else
                  Me.deletePictureUrls.Add(FileLocation.GetFolderThumbUrl(Me.workingFile))
               End If
            ElseIf answer = DialogResult.No Then
               If (pictureItem.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
                  Me.organisedPictureDereferenced = True
               End If
            End If
         End If
         If pictureItem.Properties.EmbedInFile Then
            Me.embeddedArtworkDeleted = True
         End If
         ' The entry is blanked rather than removed from workingPictures, so the Tags of the
         ' remaining panels still match their list slots.
         Me.workingPictures(pictureIndex).Data = Nothing
         Me.workingPictures(pictureIndex).Properties.Locations = PictureLocations.None

         ' Removes the panel, scrolls back to the top and restacks the remaining panels from 0
         ' with no gaps. For example, three panels 200 high end up at 0, 200 and 400, with a
         ' scroll height of 600.
         Me.artworkPanel.SuspendLayout()
         Me.artworkPanel.Controls.Remove(tabPanel)
         Me.artworkPanel.VerticalScrollPosition = 0
         Dim nextTabPosition As New Point(0, 0)
         For Each actionPanel As Control In Me.artworkPanel.Controls
            actionPanel.Location = nextTabPosition
            nextTabPosition.Y += actionPanel.Height
         Next
         Me.artworkPanel.ResumeLayout()
         Me.artworkPanel.AutoScrollHeight = nextTabPosition.Y

         Me.SetArtworkChanged(True)

         ' When the primary picture was deleted, a new one is picked by walking the panels in
         ' order. The first panel with picture data wins and stops the search. The empty Add slot
         ' is taken along the way without stopping, so it stays primary only if no panel with data
         ' follows it. The primary picture can end up as Nothing, which is then passed to
         ' SetTrackPicture.
         If pictureIndex = Me.artworkPrimaryPictureIndex Then
            Me.primaryPicturePanel = Nothing
            Me.artworkPrimaryPicture = Nothing
            Me.artworkPrimaryPictureIndex = 0
            For Each actionPanel As Control In Me.artworkPanel.Controls
               Dim candidateIndex As Integer = CInt(actionPanel.Tag)
               If candidateIndex = Me.workingPictures.Count Then
                  Me.artworkPrimaryPicture = Nothing
                  Me.artworkPrimaryPictureIndex = candidateIndex
                  Me.primaryPicturePanel = actionPanel
                  CType(actionPanel.Controls("primaryCheckBox"), CheckBox).Checked = True
               Else
                  Dim candidatePicture As Picture = Me.workingPictures(candidateIndex)
                  If candidatePicture.Data.HasValue Then
                     Me.artworkPrimaryPicture = candidatePicture
                     Me.artworkPrimaryPictureIndex = candidateIndex
                     Me.primaryPicturePanel = actionPanel
                     CType(actionPanel.Controls("primaryCheckBox"), CheckBox).Checked = True
                     Exit For
                  End If
               End If
            Next
            Me.SetTrackPicture(Me.artworkPrimaryPicture)
            Me.primaryPictureLabel.Checked = True
         End If

         ' deleted last entry, add empty entry
         If Me.artworkPanel.Controls.Count = 0 Then
            Me.AddPicture(Nothing)
            Me.artworkPanel.Controls.Item(0).Controls.Item("actionButton").Text = Localisation.GetTranslation("Tag.btn.Add", "Add")
            Me.artworkPanel.AutoScrollHeight = Me.artworkPanelHeight
         End If
      End If
      Me.IsDirty = True
   End Sub

   ''' <summary>
   ''' Reopens the save prompt for an existing picture. The current file path is offered only when
   ''' the picture links to its source file; otherwise an empty URL is passed.
   ''' </summary>
   Private Sub saveToPictureButton_click(sender As Object, e As EventArgs)
      Dim tabPanel As Control = DirectCast(sender, Button).Parent
      Dim pictureItem As Picture = Me.workingPictures(DirectCast(tabPanel.Tag, Integer))

      Dim existingFileUrl As Url
      If (pictureItem.Properties.Locations And PictureLocations.LinkToSource) <> PictureLocations.LinkToSource Then
         existingFileUrl = Url.Empty
      Else
         existingFileUrl = pictureItem.Properties.LinkedFileUrl
      End If

      Me.SetSavePictureInformation(tabPanel, pictureItem, existingFileUrl, Nothing, False)
   End Sub

   ''' <summary>
   ''' Wraps raw image data as a picture for this panel and sends it through the save prompt,
   ''' returning whether the user accepted. On the Add slot it makes a new Picture, as an album
   ''' cover when the panel is the primary one and as unknown otherwise. On an existing slot it
   ''' swaps the data in and keeps the old data, so a cancelled prompt can put it back.
   ''' </summary>
   Private Function SetSaveImageInformation(picturePanel As Control, imageData As BufferedData, sourceUrl As Url, sourceArtwork As ArtworkInformation) As Boolean
      Dim pictureItem As New Picture
      Dim pictureIndex As Integer = DirectCast(picturePanel.Tag, Integer)
      If pictureIndex >= Me.workingPictures.Count Then
         pictureItem = Nothing
      Else
         pictureItem = Me.workingPictures(pictureIndex)
      End If

      Dim previousPictureData As BufferedData
      If pictureItem Is Nothing Then
         previousPictureData = Nothing
         If (picturePanel Is Me.primaryPicturePanel) Then
            pictureItem = New Picture(PictureCategory.AlbumCover, imageData)
         Else
            pictureItem = New Picture(PictureCategory.Unknown, imageData)
         End If
      Else
         previousPictureData = pictureItem.Data
         pictureItem.Data = imageData
      End If

      Dim result As Boolean = Me.SetSavePictureInformation(picturePanel, pictureItem, sourceUrl, sourceArtwork, False)
      If Not result Then
         ' user canceled, restore old data
         pictureItem.Data = previousPictureData
         Return result
      End If

      ' Copies the picture's data as it stands after the prompt back into the caller's artwork
      ' object.
      If sourceArtwork IsNot Nothing Then
         sourceArtwork.ImageData = pictureItem.Data
      End If
      ' A newly linked organised copy is referenced again, so the kept-but-unreferenced mark is
      ' cleared.
      If (pictureItem.Properties.Locations And PictureLocations.LinkToOrganisedCopy) = PictureLocations.LinkToOrganisedCopy Then
         Me.organisedPictureDereferenced = False
      End If

      Return result
   End Function

   ''' <summary>
   ''' Asks where and how to store pictureItem, then commits it to workingPictures. A panel counts
   ''' as new when this is forced or when it is still in the Add state, with the Add label and a
   ''' hidden Save To button. New pictures are appended, shown and followed by a fresh empty Add
   ''' panel, while existing pictures replace their slot. The wait cursor is restored in Finally on
   ''' every exit, including cancel.
   ''' </summary>
   Private Function SetSavePictureInformation(picturePanel As Control, pictureItem As Picture, sourceUrl As Url, sourceArtwork As ArtworkInformation, forceNewAddedPicture As Boolean) As Boolean
      Me.Cursor = Cursors.WaitCursor
      Try
         Dim actionButton As Button = DirectCast(picturePanel.Controls("actionButton"), Button)
         Dim saveToButton As Button = DirectCast(picturePanel.Controls("saveToButton"), Button)
         Dim isNewPicture As Boolean = forceNewAddedPicture OrElse (actionButton.Text = Localisation.GetTranslation("Tag.btn.Add", "Add") AndAlso Not saveToButton.Visible)
         Dim isPrimaryPicture As Boolean = (picturePanel Is Me.primaryPicturePanel)

         Dim pictureIndex As Integer = DirectCast(picturePanel.Tag, Integer)

         ' Captured before the prompt, which receives pictureItem and may change where it is
         ' stored. It is compared afterwards to detect an embedded picture that is no longer
         ' embedded.
         Dim embeddedPictureDeleted As Boolean = pictureItem.Properties.EmbedInFile AndAlso Not isNewPicture

         ' New pictures pass -1 to the prompt instead of a list slot.
         If Not ArtworkHelper.GetSaveArtworkToInformation(Me.FindForm(), Me.workingFile, pictureItem, sourceUrl, If(isNewPicture, -1, pictureIndex), sourceArtwork) Then
            Return False
         End If

         ' An empty list is also treated as an append, because there is no slot to replace.
         If isNewPicture OrElse Me.workingPictures.Count = 0 Then
            Me.workingPictures.Add(pictureItem)

            CType(picturePanel.Controls("pictureCategoryLabel"), CheckBox).Visible = True
            With CType(picturePanel.Controls("pictureCategory"), ComboBox)
               .Text = Picture.GetPictureCategoryName(pictureItem.Properties.Category)
               .Visible = True
            End With
            CType(picturePanel.Controls("primaryCheckBox"), CheckBox).Visible = True

            CType(picturePanel.Controls("pictureLine"), Line).Visible = True
            ' The new empty panel gets the next Tag, which is the list count after this append.
            ' The scroll height then covers every panel; for example, four panels 200 high give
            ' 800.
            Me.AddPicture(Nothing)

            Me.artworkPanel.AutoScrollHeight = Me.artworkPanel.Controls.Count * Me.artworkPanelHeight
            saveToButton.Visible = True
            actionButton.Text = Localisation.GetTranslation("Tag.btn.Delete", "Delete")
         Else
            Me.workingPictures(pictureIndex) = pictureItem
         End If

         Me.SynchroniseWorkingArtwork()

         ' Multi-file edits set the shared artwork mark so every panel shows it; single-file edits
         ' rely on the resynchronisation just above.
         If Me.isMultiFile Then
            Me.SetArtworkChanged(True)
         End If

         If isPrimaryPicture Then
            Me.primaryPictureLabel.Checked = True
            Me.artworkPrimaryPicture = pictureItem
            Me.SetTrackPicture(Me.artworkPrimaryPicture)
         End If

         If embeddedPictureDeleted AndAlso Not pictureItem.Properties.EmbedInFile Then
            Me.embeddedArtworkDeleted = True
         End If

         Me.IsDirty = True

         Return True
      Finally
         Me.Cursor = Cursors.Default
      End Try
   End Function

#End Region

#Region "TAGS: LYRICS"
   ''' <summary>
   ''' Prepares the lyrics tab: it sets texts, tab order and handlers and keeps the controls in
   ''' lyricsTabControls instead of adding them to the tab. Both loaded flags start false.
   ''' </summary>
   Private Sub InitialiseLyricsTab()
      Me.lyricsPanelLoaded = False
      Me.lyricsFromFileLoaded = False

      Me.lyricsTab.TabIndex = 3
      Me.lyricsTab.Text = Localisation.GetTranslation("Tag.ctl.Lyrics  ", "Lyrics  ")

      Me.lyricistLabel.Tag = TagCode.Lyricist
      Me.lyricistLabel.Text = Localisation.GetTranslation("Tag.ctl.lyricist:", "lyricist:")
      Me.lyricistField.TabIndex = 2

      Me.showUnsynchronisedLyrics.Text = Localisation.GetTranslation("Tag.ctl.unsynchroni", "unsynchronised")
      AddHandler Me.showUnsynchronisedLyrics.Click, AddressOf showUnsynchronisedLyrics_Click

      Me.showSynchronisedLyrics.Text = Localisation.GetTranslation("Tag.ctl.syly", "synchronised lyrics")
      AddHandler Me.showSynchronisedLyrics.Click, AddressOf showSynchronisedLyrics_Click

      Me.lyricsLabel.Text = Localisation.GetTranslation("Sys.ctl.F2A42B33", "lyrics:")
      Me.lyricsLabel.Visible = False

      Me.lyricsField.MultiLine = True
      Me.lyricsField.TabIndex = 5
      Me.lyricsField.Initialise()

      Me.markNoLyrics.Text = Localisation.GetTranslation("Tag.ctl.maasNoly", "mark as having no lyrics")
      Me.markNoLyrics.TabIndex = 10

      Me.lyricsSearchButton.Text = Localisation.GetTranslation("Main.menu.SeIn", "Search Internet")
      Me.lyricsSearchButton.Font = Fonts.Small

      Me.lyricsTabControls = New Win32Control() {Me.lyricsSearchButton, Me.markNoLyrics, Me.lyricistField, Me.lyricistLabel, Me.showUnsynchronisedLyrics, Me.showSynchronisedLyrics, Me.lyricsField, Me.lyricsLabel}

      AddFieldHandler(Me.lyricsTab)

      AddHandler Me.lyricistField.Leave, AddressOf lyricistField_Leave
      AddHandler Me.lyricsLabel.Click, AddressOf lyricsLabel_Click
      AddHandler Me.lyricsField.Enter, AddressOf lyricsField_Enter
      AddHandler Me.lyricsField.Leave, AddressOf lyricsField_Leave
      AddHandler Me.markNoLyrics.Click, AddressOf markNoLyrics_Click
      AddHandler Me.lyricsSearchButton.Click, AddressOf lyricsSearchButton_Click
   End Sub

   ''' <summary>
   ''' Attaches the stored controls on the first call only, because clearing the array makes later
   ''' calls do nothing.
   ''' </summary>
   Private Sub ActivateLyricsTab()
      If Not Me.lyricsTabControls Is Nothing Then
         Me.lyricsTab.Controls.AddRange(Me.lyricsTabControls)
         Me.lyricsTabControls = Nothing
         Win32Control.Initialise(Me.lyricsTab)
      End If
   End Sub

   ''' <summary>
   ''' Stops a lyrics lookup that is still running, then disposes the lyrics controls only if they
   ''' were never attached, since the array is Nothing after ActivateLyricsTab.
   ''' </summary>
   Private Sub DisposeLyricsTab()
      If Not Me.lyricsRetrievalThread Is Nothing AndAlso Me.lyricsRetrievalThread.IsAlive Then
         Me.lyricsRetrievalThread.Abort()
         Me.lyricsRetrievalThread = Nothing
      End If
      If Not Me.lyricsTabControls Is Nothing Then
         For Each lyricsControl As Win32Control In Me.lyricsTabControls
            DirectCast(lyricsControl, System.ComponentModel.Component).Dispose()
         Next
      End If
   End Sub

   ''' <summary>
   ''' Returns the tab to an empty state for the next file. It clears the loaded and clicked flags,
   ''' the fields and the check marks, hides both lyrics-kind radio buttons and reapplies the
   ''' editor's current enabled state.
   ''' </summary>
   Private Sub ResetLyricsTab()
      Me.lyricsPanelLoaded = False
      Me.lyricsFromFileLoaded = False
      Me.lyricsClicked = False

      Me.lyricistLabel.Checked = False
      Me.lyricistField.Text = ""

      Me.showUnsynchronisedLyrics.Visible = False
      Me.showSynchronisedLyrics.Visible = False

      Me.lyricsLabel.Checked = False
      Me.lyricsField.Text = ""

      Me.markNoLyrics.Checked = False
      Me.markNoLyricsClicked = False
      Me.SetLyricsTabEnabled(Me.isEnabled)
   End Sub

#End Region

End Class
