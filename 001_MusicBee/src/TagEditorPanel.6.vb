' Edits the sorting and artwork tabs of the tag editor. The title, album, album artist, artist and
' composer boxes on the sorting tab mirror their text into the main tab fields and the working
' file. The sort-as boxes write sort tags and, for names of the artist kind, a per-name sort
' mapping. The controls are built by InitialiseSortingTab but only join the tab in
' ActivateSortingTab, and LoadSortingTab copies values in and flags names with no sort value. The
' isLoadComplete flag separates code-driven writes from user edits: SetSortingTabSortValues and
' the mapping dialog clear it so the sort-as TextChanged handlers ignore their own assignments.
' The artwork region builds its category list once, fills a scrolling panel with one sub-panel per
' picture on each load, and keeps removed panels in freeArtworkTabs on reset.
Partial Friend NotInheritable Class TagEditorPanel
    Inherits Controls.DesignerPanel


#Region "Fields"

    ' working file
    Private ReadOnly workingPictures As List(Of Media.Picture)
    ''' <summary>
    ''' Set to 0 by ResetArtworkTab each time the artwork tab is cleared.
    ''' </summary>
    Private artworkPrimaryPictureIndex As Int32

    ' tristate flags
    Private artworkChanged As Boolean
    Private embeddedArtworkDeleted As Boolean
    ''' <summary>
    ''' Set to 0 by ResetArtworkTab along with the other artwork state.
    ''' </summary>
    Private removedArtworkCount As Int32

    ''' <summary>
    ''' Its child controls are added lazily by ActivateSortingTab rather than at construction.
    ''' </summary>
    Private ReadOnly sortingTab As Controls.TabPage
    Private ReadOnly artworkTab As Controls.TabPage

    ' the linked objects used for display of difference icons and tags summary box
    ''' <summary>
    ''' Tag codes are removed from this set once the user edits the matching sort field.
    ''' </summary>
    Private ReadOnly differences As HashSet(Of Media.TagCode)

    ' other form controls
    Private ReadOnly alertProvider As ErrorProvider

    ' temp handles
    Private sortingTabControls() As Win32Control

#Region "Sorting Tab"

    Private ReadOnly titleOriginalLabel As Controls.CheckBox
    Private ReadOnly titleOriginalField As Controls.TextBox
    Private ReadOnly titleSortAsLabel As Controls.CheckBox
    Private ReadOnly titleSortAsField As Controls.TextBox
    Private ReadOnly albumOriginalLabel As Controls.CheckBox
    Private ReadOnly albumOriginalField As Controls.TextBox
    Private ReadOnly albumSortAsLabel As Controls.CheckBox
    Private ReadOnly albumSortAsField As Controls.TextBox
    Private ReadOnly albumArtistOriginalLabel As Controls.CheckBox
    Private ReadOnly albumArtistOriginalField As Controls.TextBox
    Private ReadOnly albumArtistSortAsLabel As Controls.CheckBox
    Private ReadOnly albumArtistSortAsField As Controls.TextBox
    Private ReadOnly artistOriginalLabel As Controls.CheckBox
    Private ReadOnly artistOriginalField As Controls.TextBox
    Private ReadOnly artistSortAsLabel As Controls.CheckBox
    Private ReadOnly artistSortAsField As Controls.TextBox
    Private ReadOnly composerOriginalLabel As Controls.CheckBox
    Private ReadOnly composerOriginalField As Controls.TextBox
    Private ReadOnly composerSortAsLabel As Controls.CheckBox
    Private ReadOnly composerSortAsField As Controls.TextBox
    Private ReadOnly individualsInfoLabel As Controls.Label
    Private ReadOnly editIndividualsButton As Controls.Button
    ''' <summary>
    ''' Holds the open dialog only for the duration of editIndividualsButton_Click and is set back
    ''' to Nothing afterwards.
    ''' </summary>
    Private nameSortMappingDialog As NameSortMappingDialog
    ''' <summary>
    ''' Nothing after each LoadSortingTab until InitialiseArtistSortMapping fills it. Keys are plain
    ''' names, or "composer:" plus the name when a composer must be kept apart from an artist of the
    ''' same name.
    ''' </summary>
    Private artistSortMapping As Dictionary(Of String, String)

    ''' <summary>
    ''' Sets texts, tags, autocomplete sources and tab order, and wires the events. It does not add
    ''' the controls to sortingTab; ActivateSortingTab does that later.
    ''' </summary>
    Private Sub InitialiseSortingTab()

        ' 
        ' sortingTab
        ' 
        sortingTab.Bounds = New Rectangle(4, 23, 562, Height - Display.DefaultFontHeight - 12)
        sortingTab.Text = Localisation.GetTranslation("Tag.ctl.Sorting", "Sorting")

        ' One localised string is shared by all five sort-as check boxes.
        Dim sortAsTemplate As String = Localisation.GetTranslation("Tag.ctl.sortas", "sort as:")

        ' 
        ' titleOriginalLabel
        ' 
        titleOriginalLabel.Text = Localisation.GetTranslation("Tag.ctl.trti", "track title:")

        ' 
        ' titleSortAsLabel
        ' 
        titleSortAsLabel.Text = sortAsTemplate
        ' The Tag on each sort-as check box records the sort tag code that the box belongs to.
        titleSortAsLabel.Tag = Media.TagCode.SortTitle

        ' 
        ' albumOriginalLabel
        ' 
        albumOriginalLabel.Text = Localisation.GetTranslation("Tag.ctl.album:", "album:")

        ' 
        ' albumOriginalField
        ' 
        albumOriginalField.AutoCompleteItems = albumField.AutoCompleteItems
        albumOriginalField.AutoCompleteNames = True
        albumOriginalField.AutoCompleteMode = AutoCompleteMode.Suggest

        ' 
        ' albumSortAsLabel
        ' 
        albumSortAsLabel.Text = sortAsTemplate
        albumSortAsLabel.Tag = Media.TagCode.SortAlbum

        ' 
        ' albumArtistOriginalLabel
        ' 
        albumArtistOriginalLabel.Text = Localisation.GetTranslation("Tag.ctl.alar", "album artist:")

        ' 
        ' albumArtistOriginalField
        ' 
        albumArtistOriginalField.AutoCompleteItems = albumArtistField.AutoCompleteItems
        albumArtistOriginalField.AutoCompleteNames = True
        albumArtistOriginalField.AutoCompleteMode = AutoCompleteMode.Suggest

        ' 
        ' albumArtistSortAsLabel
        ' 
        albumArtistSortAsLabel.Text = sortAsTemplate
        albumArtistSortAsLabel.Tag = Media.TagCode.SortAlbumArtist
        ' Places the "not mapped" alert icon of SetSortingFieldAlerts at the right edge of the
        ' box. Only the three name fields that get alerts are set up this way.
        alertProvider.SetIconAlignment(albumArtistSortAsField, ErrorIconAlignment.MiddleRight)

        ' 
        ' artistOriginalLabel
        ' 
        artistOriginalLabel.Text = Localisation.GetTranslation("Tag.ctl.artist:", "artist:")

        ' 
        ' artistOriginalField
        ' 
        artistOriginalField.AutoCompleteItems = artistField.AutoCompleteItems
        ' Only the artist box accepts multiple values for autocomplete, matching the main artist
        ' field whose padding it also copies.
        artistOriginalField.AutoCompleteMultiValue = True
        artistOriginalField.AutoCompleteNames = True
        artistOriginalField.AutoCompleteMode = AutoCompleteMode.Suggest
        artistOriginalField.Padding = artistField.Padding

        ' 
        ' artistSortAsLabel
        ' 
        artistSortAsLabel.Text = sortAsTemplate
        artistSortAsLabel.Tag = Media.TagCode.SortArtist
        alertProvider.SetIconAlignment(artistSortAsField, ErrorIconAlignment.MiddleRight)

        ' 
        ' composerOriginalLabel
        ' 
        composerOriginalLabel.Text = Localisation.GetTranslation("Tag.ctl.composer:", "composer:")

        ' 
        ' composerOriginalField
        ' 
        composerOriginalField.AutoCompleteItems = composerField.AutoCompleteItems
        composerOriginalField.AutoCompleteNames = True
        composerOriginalField.AutoCompleteMode = AutoCompleteMode.Suggest

        ' 
        ' composerSortAsLabel
        ' 
        composerSortAsLabel.Text = sortAsTemplate
        composerSortAsLabel.Tag = Media.TagCode.SortComposer
        alertProvider.SetIconAlignment(composerSortAsField, ErrorIconAlignment.MiddleRight)

        ' 
        ' individualsInfoLabel
        ' 
        individualsInfoLabel.Text = Localisation.GetTranslation("Tag.msg.Etsvfiaoc", "custom sort values for individual artists and composers:")

        ' 
        ' editIndividualsButton
        ' 
        editIndividualsButton.Text = Localisation.GetTranslation("Tag.msg.EditInd", "Edit Custom Sort Values...")
        ' The button width is the measured caption width plus 10 scaled pixels, and its height is
        ' the small button height plus 2 scaled pixels, so it fits the translated text at any DPI.
        editIndividualsButton.Size = New Size(TextRendering.MeasureText(editIndividualsButton.Text, Fonts.Small).Width + Display.DpiScaledPx(10), MusicBee.Controls.Button.DefaultSmallHeight + Display.DpiScaledPx(2))
        editIndividualsButton.Font = Fonts.Small

        ' The array lists controls from the bottom of the tab to the top. Until ActivateSortingTab
        ' runs, this array is the only owner of the controls.
        sortingTabControls = New Win32Control() _
        {
            editIndividualsButton, individualsInfoLabel, composerSortAsField, composerSortAsLabel,
            composerOriginalField, composerOriginalLabel, artistSortAsField, artistSortAsLabel,
            artistOriginalField, artistOriginalLabel, albumArtistSortAsField, albumArtistSortAsLabel,
            albumArtistOriginalField, albumArtistOriginalLabel, albumSortAsField, albumSortAsLabel,
            albumOriginalField, albumOriginalLabel, titleSortAsField, titleSortAsLabel,
            titleOriginalField, titleOriginalLabel
        }

        ' TabIndex is 100 minus the array position: editIndividualsButton at index 0 gets 100 and
        ' titleOriginalLabel at index 21 gets 79, so tabbing runs from the title label down to the
        ' button.
        For controlIndex = sortingTabControls.Length - 1 To 0 Step -1
            sortingTabControls(controlIndex).TabIndex = 100 - controlIndex
        Next

        ' Original boxes reuse the main tab's Leave handlers (titleField_Leave and so on). Sort-as
        ' boxes have their own Leave handlers.
        AddHandler titleOriginalField.TextChanged, AddressOf titleOriginalField_TextChanged
        AddHandler titleOriginalField.Leave, AddressOf titleField_Leave
        AddHandler titleSortAsField.TextChanged, AddressOf titleSortAsField_TextChanged
        AddHandler titleSortAsField.Leave, AddressOf titleSortAsField_Leave
        AddHandler albumOriginalField.TextChanged, AddressOf albumOriginalField_TextChanged
        AddHandler albumOriginalField.Leave, AddressOf albumField_Leave
        AddHandler albumSortAsField.TextChanged, AddressOf albumSortAsField_TextChanged
        AddHandler albumSortAsField.Leave, AddressOf albumSortAsField_Leave
        AddHandler albumArtistOriginalField.TextChanged, AddressOf albumArtistOriginalField_TextChanged
        AddHandler albumArtistOriginalField.Leave, AddressOf albumArtistField_Leave
        AddHandler albumArtistSortAsField.TextChanged, AddressOf albumArtistSortAsField_TextChanged
        AddHandler albumArtistSortAsField.Leave, AddressOf albumArtistSortAsField_Leave
        AddHandler artistOriginalField.TextChanged, AddressOf artistOriginalField_TextChanged
        AddHandler artistOriginalField.Leave, AddressOf artistField_Leave
        AddHandler artistSortAsField.TextChanged, AddressOf artistSortAsField_TextChanged
        AddHandler artistSortAsField.Leave, AddressOf artistSortAsField_Leave
        AddHandler composerOriginalField.TextChanged, AddressOf composerOriginalField_TextChanged
        AddHandler composerOriginalField.Leave, AddressOf composerField_Leave
        AddHandler composerSortAsField.TextChanged, AddressOf composerSortAsField_TextChanged
        AddHandler composerSortAsField.Leave, AddressOf composerSortAsField_Leave
        AddHandler editIndividualsButton.Click, AddressOf editIndividualsButton_Click

    End Sub

    ''' <summary>
    ''' Runs its body once. Clearing sortingTabControls makes later calls do nothing and leaves the
    ''' controls owned by sortingTab.Controls.
    ''' </summary>
    Private Sub ActivateSortingTab()
        If sortingTabControls IsNot Nothing Then
            sortingTab.Controls.AddRange(sortingTabControls)
            sortingTabControls = Nothing
            Win32Control.Initialise(sortingTab)
            AddFieldHandler(sortingTab)
        End If
    End Sub

    ''' <summary>
    ''' Disposes the controls only if the tab was never activated. After ActivateSortingTab they
    ''' belong to the tab's Controls collection and the array is Nothing.
    ''' </summary>
    Private Sub DisposeSortingTab()

        If sortingTabControls IsNot Nothing Then
            For Each sortingControl As Win32Control In sortingTabControls
                sortingControl.Dispose()
            Next
        End If

    End Sub

    ''' <summary>
    ''' Unchecks only check boxes that are direct children of the tab. The individuals button stays
    ''' disabled until SetSortingFieldAlerts enables it again.
    ''' </summary>
    Private Sub ResetSortingTab()

        For Each c As Control In sortingTab.Controls
            Dim chk As Controls.CheckBox = TryCast(c, Controls.CheckBox)
            If chk IsNot Nothing Then
                chk.Checked = False
            End If
        Next c
        editIndividualsButton.Enabled = False
        SetSortingTabEnabled(True)

    End Sub

    ''' <summary>
    ''' Dropping the mapping makes the first sort edit after a load fetch it again through
    ''' InitialiseArtistSortMapping. The values must be copied before alerts are set, because the
    ''' alerts read the original and sort-as boxes.
    ''' </summary>
    Private Sub LoadSortingTab()

        artistSortMapping = Nothing
        ResetSortingTabValues()
        SetSortingFieldAlerts()

    End Sub

    ''' <summary>
    ''' Fetches the mapping only when it is Nothing, so every edit made after a load works on the
    ''' same dictionary.
    ''' </summary>
    Private Sub InitialiseArtistSortMapping()

        If artistSortMapping Is Nothing Then
            artistSortMapping = Media.MediaFileComparer.GetCloneArtistSortMapping()
        End If

    End Sub

    ''' <summary>
    ''' Only artist, album artist and composer can get this alert; title and album are never
    ''' checked. Example: artist "Queen" with an empty sort-as box and no "Queen" key in the mapping
    ''' shows the icon.
    ''' </summary>
    Private Sub SetSortingFieldAlerts()

        Const artistSortNotMapped As String = "no custom sort value is defined for this name"

        Dim setAlert As New SetSortFieldAlertDelegate _
            (
                Sub(originalTextControl As Controls.TextBox, field As Media.TagCode, sortAsTextControl As Controls.TextBox, sortField As Media.TagCode)

                    Dim sortAs As String = sortAsTextControl.Text

                    ' An alert is set only when the sort-as box is empty, the original has
                    ' text, and IsMapped returns False. Every other case clears the alert, so
                    ' repeated calls never leave a stale icon.
                    If sortAs.Length = 0 AndAlso Not String.IsNullOrEmpty(originalTextControl.Text) Then
                        ' A composer is looked up under "composer:" plus its name, which is the
                        ' key composerSortAsField_TextChanged uses when a composer shares a name
                        ' with an artist.
                        If Not Media.MediaFileComparer.IsMapped(If(field = Media.TagCode.Composer, "composer:" + originalTextControl.Text, originalTextControl.Text), artistSortMapping) Then
                            alertProvider.SetError(sortAsTextControl, artistSortNotMapped)
                            Return
                        End If
                    End If

                    alertProvider.SetError(sortAsTextControl, "")

                End Sub
            )

        ' Enables the button that ResetSortingTab disabled, so custom values can be edited once a
        ' file's values are loaded.
        editIndividualsButton.Enabled = True
        setAlert.Invoke(artistOriginalField, Media.TagCode.Artist, artistSortAsField, Media.TagCode.SortArtist)
        setAlert.Invoke(albumArtistOriginalField, Media.TagCode.AlbumArtist, albumArtistSortAsField, Media.TagCode.SortAlbumArtist)
        setAlert.Invoke(composerOriginalField, Media.TagCode.Composer, composerSortAsField, Media.TagCode.SortComposer)

    End Sub

    ''' <summary>
    ''' Copies the main tab's current text into the five original boxes. The sort-as boxes are then
    ''' refreshed with source Assignment rather than User.
    ''' </summary>
    Private Sub ResetSortingTabValues()

        titleOriginalField.Text = titleField.Text
        albumOriginalField.Text = albumField.Text
        albumArtistOriginalField.Text = albumArtistField.Text
        artistOriginalField.Text = artistField.Text
        composerOriginalField.Text = composerField.Text
        SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.Assignment)

    End Sub

    Private Sub SetSortingTabSortValues(source As Controls.TextChangeSource)

        Dim sortField As Media.TagCode
        Dim sortAsField As Controls.TextBox
        ' Clears isLoadComplete for the whole refresh, so the sort-as TextChanged handlers skip
        ' writing to workingFile, the mapping and differences while values are being assigned. The
        ' previous value is restored at the end.
        Dim wasLoadComplete As Boolean = isLoadComplete
        isLoadComplete = False

        Dim setValues As New MethodInvoker _
            (
                Sub()

                End Sub
            )

        ' Each sort tag and its sort-as box are assigned to the shared locals just before
        ' setValues is invoked for that pair.
        sortField = Media.TagCode.SortTitle
        sortAsField = titleSortAsField
        setValues.Invoke()
        sortField = Media.TagCode.SortAlbum
        sortAsField = albumSortAsField
        setValues.Invoke()
        sortField = Media.TagCode.SortAlbumArtist
        sortAsField = albumArtistSortAsField
        setValues.Invoke()
        sortField = Media.TagCode.SortArtist
        sortAsField = artistSortAsField
        setValues.Invoke()
        sortField = Media.TagCode.SortComposer
        sortAsField = composerSortAsField
        setValues.Invoke()

        ' Restores the saved value rather than setting True, so a refresh run during loading does
        ' not mark the load as complete.
        isLoadComplete = wasLoadComplete

    End Sub

    ''' <summary>
    ''' The same enabled state is applied to all ten text boxes, both original and sort-as.
    ''' </summary>
    Private Sub SetSortingTabEnabled(isEnabled As Boolean)

        titleOriginalField.ResetState(isEnabled)
        titleSortAsField.ResetState(isEnabled)
        albumOriginalField.ResetState(isEnabled)
        albumSortAsField.ResetState(isEnabled)
        albumArtistOriginalField.ResetState(isEnabled)
        albumArtistSortAsField.ResetState(isEnabled)
        artistOriginalField.ResetState(isEnabled)
        artistSortAsField.ResetState(isEnabled)
        composerOriginalField.ResetState(isEnabled)
        composerSortAsField.ResetState(isEnabled)

    End Sub

    ''' <summary>
    ''' Each original-box handler copies the text to the main tab field and to the working file tag,
    ''' then refreshes the sort-as boxes as a user change.
    ''' </summary>
    Private Sub titleOriginalField_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)

        titleField.Text = titleOriginalField.Text
        workingFile(Media.TagCode.Title) = titleOriginalField.Text
        SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)

    End Sub

    ''' <summary>
    ''' Runs only after loading is complete, so text set by SetSortingTabSortValues or during load
    ''' is not treated as a user edit of the sort title.
    ''' </summary>
    Private Sub titleSortAsField_TextChanged(sender As Object, e As EventArgs)

        If isLoadComplete Then
            differences.Remove(Media.TagCode.SortTitle)
            workingFile(Media.TagCode.SortTitle) = titleSortAsField.Text
            SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)
        End If

    End Sub

    ''' <summary>
    ''' When the text was modified, the field is updated from the value the TextChanged handler
    ''' already stored in workingFile.
    ''' </summary>
    Private Sub titleSortAsField_Leave(sender As Object, e As Controls.TextChangedEventArgs)

        If e.IsModified Then
            UpdateField(Media.TagCode.SortTitle, workingFile.GetTagValue(Media.TagCode.SortTitle))
            titleSortAsField_TextChanged(Me, e)
        End If

    End Sub

    Private Sub albumOriginalField_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)

        albumField.Text = albumOriginalField.Text
        workingFile(Media.TagCode.Album) = albumOriginalField.Text
        SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)

    End Sub

    Private Sub albumSortAsField_TextChanged(sender As Object, e As EventArgs)

        If isLoadComplete Then
            differences.Remove(Media.TagCode.SortAlbum)
            workingFile(Media.TagCode.SortAlbum) = albumSortAsField.Text
            SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)
        End If

    End Sub

    Private Sub albumSortAsField_Leave(sender As Object, e As Controls.TextChangedEventArgs)

        If e.IsModified Then
            UpdateField(Media.TagCode.SortAlbum, workingFile.GetTagValue(Media.TagCode.SortAlbum))
            SetSortingFieldAlerts()
        End If

    End Sub

    Private Sub albumArtistOriginalField_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)

        albumArtistField.Text = albumArtistOriginalField.Text
        ' The album artist box writes AlbumArtistTagged, not AlbumArtist, in the working file.
        workingFile(Media.TagCode.AlbumArtistTagged) = albumArtistOriginalField.Text
        SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)

    End Sub

    ''' <summary>
    ''' Besides the sort tag, updates the mapping entry keyed by the album artist name.
    ''' </summary>
    Private Sub albumArtistSortAsField_TextChanged(sender As Object, e As EventArgs)

        If isLoadComplete Then
            differences.Remove(Media.TagCode.SortAlbumArtist)
            workingFile(Media.TagCode.SortAlbumArtist) = albumArtistSortAsField.Text
            InitialiseArtistSortMapping()

            ' An empty sort-as value removes the name's mapping entry; otherwise the entry is
            ' added or overwritten. Example: "The Band" with sort-as "Band, The" stores that pair,
            ' and clearing the box removes the "The Band" key.
            If albumArtistSortAsField.Text.Length = 0 Then
                artistSortMapping.Remove(albumArtistOriginalField.Text)
            Else
                artistSortMapping(albumArtistOriginalField.Text) = albumArtistSortAsField.Text
            End If

            SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)
        End If

    End Sub

    Private Sub albumArtistSortAsField_Leave(sender As Object, e As Controls.TextChangedEventArgs)

        If e.IsModified Then
            UpdateField(Media.TagCode.SortAlbumArtist, workingFile.GetTagValue(Media.TagCode.SortAlbumArtist))
            SetSortingFieldAlerts()
        End If

    End Sub

    Private Sub artistOriginalField_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)

        artistField.Text = artistOriginalField.Text
        workingFile(Media.TagCode.Artist) = artistOriginalField.Text
        SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)

    End Sub

    ''' <summary>
    ''' Keeps the artist's mapping entry in step with the sort-as box, in the same way the album
    ''' artist handler does.
    ''' </summary>
    Private Sub artistSortAsField_TextChanged(sender As Object, e As EventArgs)

        If isLoadComplete Then
            differences.Remove(Media.TagCode.SortArtist)
            workingFile(Media.TagCode.SortArtist) = artistSortAsField.Text
            InitialiseArtistSortMapping()

            If artistSortAsField.Text.Length = 0 Then
                artistSortMapping.Remove(artistOriginalField.Text)
            Else
                artistSortMapping(artistOriginalField.Text) = artistSortAsField.Text
            End If

            SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)
        End If

    End Sub

    Private Sub artistSortAsField_Leave(sender As Object, e As Controls.TextChangedEventArgs)

        If e.IsModified Then
            UpdateField(Media.TagCode.SortArtist, workingFile.GetTagValue(Media.TagCode.SortArtist))
            SetSortingFieldAlerts()
        End If

    End Sub

    Private Sub composerOriginalField_TextChanged(sender As Object, e As Controls.TextChangedEventArgs)

        composerField.Text = composerOriginalField.Text
        workingFile(Media.TagCode.Composer) = composerOriginalField.Text
        SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)

    End Sub

    ''' <summary>
    ''' Picks the mapping key before updating it, so a composer's sort value does not replace the
    ''' entry of an artist with the same name.
    ''' </summary>
    Private Sub composerSortAsField_TextChanged(sender As Object, e As EventArgs)

        If isLoadComplete Then
            differences.Remove(Media.TagCode.SortComposer)
            workingFile(Media.TagCode.SortComposer) = composerSortAsField.Text
            InitialiseArtistSortMapping()
            Dim originalText As String = composerOriginalField.Text

            ' Names are compared ignoring case. Example: composer "Prince" with artist "prince"
            ' gives the key "composer:Prince"; with no match the plain name is the key.
            If String.Compare(composerOriginalField.Text, artistOriginalField.Text, StringComparison.OrdinalIgnoreCase) = 0 _
                OrElse String.Compare(composerOriginalField.Text, albumArtistOriginalField.Text, StringComparison.OrdinalIgnoreCase) = 0 Then

                originalText = "composer:" + originalText
            Else
                ' When the composer no longer matches either artist box, any earlier prefixed
                ' entry for this name is removed so only the plain-name entry is left.
                artistSortMapping.Remove("composer:" + composerOriginalField.Text)
            End If

            If composerSortAsField.Text.Length = 0 Then
                artistSortMapping.Remove(originalText)
            Else
                artistSortMapping(originalText) = composerSortAsField.Text
            End If

            SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)
        End If

    End Sub

    Private Sub composerSortAsField_Leave(sender As Object, e As Controls.TextChangedEventArgs)

        If e.IsModified Then
            UpdateField(Media.TagCode.SortComposer, workingFile.GetTagValue(Media.TagCode.SortComposer))
            SetSortingFieldAlerts()
        End If

    End Sub


    ''' <summary>
    ''' Opens the mapping dialog 30 pixels right of and below the parent form. It passes the working
    ''' file and the shared mapping, so changes made in the dialog are visible in artistSortMapping
    ''' afterwards.
    ''' </summary>
    Private Sub editIndividualsButton_Click(sender As Object, e As EventArgs)

        Dim parentLocation As Point = ParentForm.Location
        InitialiseArtistSortMapping()
        nameSortMappingDialog = New NameSortMappingDialog(New Point(parentLocation.X + 30, parentLocation.Y + 30), Media.TagCode.Artist, workingFile, artistSortMapping)

        ' Using disposes the dialog whether or not the user confirms it.
        Using nameSortMappingDialog
            If nameSortMappingDialog.ShowDialog(Me) = DialogResult.OK Then
                Dim updateSortField As New UpdateSortFieldDelegate _
                    (
                        Sub(originalTextControl As Controls.TextBox, field As Media.TagCode, sortAsTextControl As Controls.TextBox, sortField As Media.TagCode)

                            Dim sortAs As String = Nothing

                            If field = Media.TagCode.Composer Then
                                ' A composer first tries its prefixed key and falls back to the
                                ' plain name. A name found under neither key gets an empty sort
                                ' value.
                                If Not artistSortMapping.TryGetValue("composer:" + originalTextControl.Text, sortAs) AndAlso Not artistSortMapping.TryGetValue(originalTextControl.Text, sortAs) Then
                                    sortAs = ""
                                End If
                            ElseIf Not artistSortMapping.TryGetValue(originalTextControl.Text, sortAs) Then
                                sortAs = ""
                            End If
                            ' A sort field is changed only if the working file already has a value
                            ' for it and that value differs ignoring case, so untagged files do
                            ' not gain sort tags here. Clearing isLoadComplete stops the sort-as
                            ' TextChanged handler from writing the value back into the mapping.
                            If workingFile.TagHasValue(sortField) AndAlso String.Compare(workingFile.GetTagValue(sortField), sortAs, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                isLoadComplete = False
                                UpdateField(sortField, sortAs)
                                isLoadComplete = True
                            End If

                        End Sub
                    )

                updateSortField.Invoke(artistOriginalField, Media.TagCode.Artist, artistSortAsField, Media.TagCode.SortArtist)
                updateSortField.Invoke(albumArtistOriginalField, Media.TagCode.AlbumArtist, albumArtistSortAsField, Media.TagCode.SortAlbumArtist)
                updateSortField.Invoke(composerOriginalField, Media.TagCode.Composer, composerSortAsField, Media.TagCode.SortComposer)
                SetSortingTabSortValues(MusicBee.Controls.TextChangeSource.User)
                ' These calls clear errorProvider icons. The "not mapped" alerts of
                ' alertProvider are set again from the edited mapping.
                errorProvider.SetError(artistSortAsField, "")
                errorProvider.SetError(albumArtistSortAsField, "")
                errorProvider.SetError(composerSortAsField, "")
                ' Runs after the refresh so the alerts reflect the mapping as edited in the
                ' dialog.
                SetSortingFieldAlerts()
            End If
        End Using

        ' Cleared after the Using block, so the field never refers to a disposed dialog.
        nameSortMappingDialog = Nothing

    End Sub

#End Region

#Region "Artwork Tab"

    ''' <summary>
    ''' Built once by InitialiseArtworkTab: Unknown with an empty name comes first, followed by each
    ''' category that has a name.
    ''' </summary>
    Private pictureCategories As List(Of EnumInfo)
    ''' <summary>
    ''' Set to 0 by ResetArtworkTab.
    ''' </summary>
    Private pictureCounter As Int32

    ''' <summary>
    ''' Picture panels removed by ResetArtworkTab are kept here instead of being disposed.
    ''' </summary>
    Private ReadOnly freeArtworkTabs As List(Of Controls.DesignerPanel)
    Private ReadOnly artworkPanel As Controls.Panel
    ''' <summary>
    ''' The height of one picture panel, used by LoadArtworkTab to size the scroll range.
    ''' </summary>
    Private artworkPanelHeight As Int32

    ''' <summary>
    ''' SuspendLayout and ResumeLayout(False) group the layout changes, and no layout pass is forced
    ''' at the end.
    ''' </summary>
    Private Sub InitialiseArtworkTab()
        ' Artwork tab
        artworkTab.SuspendLayout()
        artworkTab.Controls.Add(artworkPanel)
        artworkTab.TabIndex = 2
        artworkTab.Text = Localisation.GetTranslation("Tag.ctl.Artwork ", "Artwork ")

        artworkPanel.ScrollBars = ScrollBars.Vertical
        artworkPanel.ShowBorders = False
        artworkPanel.TabIndex = 1
        artworkPanel.ScrollMouseWheelIncrement = MusicBee.Controls.TextBox.DefaultHeight
        artworkPanel.Initialise()
        ' Each picture's panel holds the 150 px picture and its fields; larger fonts add eleven
        ' rows' worth of their extra height.
        artworkPanelHeight = 170 + 11 * fontDeltaHeight

        artworkTab.ResumeLayout(False)

        pictureCategories = New List(Of EnumInfo)()
        pictureCategories.Add(New EnumInfo(Media.PictureCategory.Unknown, ""))

        ' Tries category values 0 to 20 and keeps only those for which GetPictureCategoryName
        ' returns a non-empty name.
        For i As Int32 = 0 To 20
            Dim pc As Media.PictureCategory = CType(i, Media.PictureCategory)
            Dim categoryName As String = Media.Picture.GetPictureCategoryName(pc)

            If categoryName.Length > 0 Then
                pictureCategories.Add(New EnumInfo(pc, categoryName))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only resets the tab, which leaves the picture panels in freeArtworkTabs.
    ''' </summary>
    Private Sub DisposeArtworkTab()

        ResetArtworkTab()

    End Sub

    ''' <summary>
    ''' Clears the artwork state so that LoadArtworkTab can repopulate it from workingPictures.
    ''' </summary>
    Private Sub ResetArtworkTab()

        removedArtworkCount = 0

        ' Walks backwards because RemoveAt shifts the later indices down. Each panel's "picture"
        ' box is cleared before the panel is added to freeArtworkTabs.
        For panelIndex As Int32 = artworkPanel.Controls.Count - 1 To 0 Step -1
            Dim picturePanel As Controls.DesignerPanel = CType(artworkPanel.Controls(panelIndex), Controls.DesignerPanel)
            artworkPanel.Controls.RemoveAt(panelIndex)
            CType(picturePanel.Controls("picture"), Controls.PictureBox).Clear()
            freeArtworkTabs.Add(picturePanel)
        Next

        pictureCounter = 0
        primaryPicturePanel = Nothing
        artworkPrimaryPictureIndex = 0

        ' reset tristate flags
        artworkChanged = False
        embeddedArtworkDeleted = False

    End Sub

    ''' <summary>
    ''' Requires the artwork to be loaded and the tab reset. Adds one entry per working picture,
    ''' then a trailing AddPicture(Nothing) entry.
    ''' </summary>
    Private Sub LoadArtworkTab()

        ' Blocks until the artwork is loaded, so that workingPictures is complete before it is
        ' enumerated.
        WaitArtworkLoaded()

        For Each p As Media.Picture In workingPictures
            AddPicture(p)
        Next

        AddPicture(Nothing)
        ' Scroll height is the control count times the panel height. Example: 3 pictures plus the
        ' trailing entry with fontDeltaHeight 0 gives 4 × 170 = 680.
        artworkPanel.AutoScrollHeight = artworkPanel.Controls.Count * artworkPanelHeight
        artworkPanel.VerticalScrollPosition = 0
        ' The primary picture panel is the control at index 0 of the panel's collection.
        primaryPicturePanel = artworkPanel.Controls(0)

    End Sub

#End Region

#End Region

End Class
