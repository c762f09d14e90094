' Drives the tag editor's field rows, its "sort as" controls and its artwork cells, writing each
' edit into `_mediaFile` either directly with SetTagValue or through ApplyTagValue.
' `_eventsEnabled` is the shared gate: change handlers write only while it is True, and
' RefreshSortBoxes and the sort-values dialog clear it while they fill boxes themselves.
' InitializeSortControls must run before AttachSortControls, because it builds `_sortControlsAll`,
' which AttachSortControls moves onto the sorting page once. Artwork cells are children of
' `_pictureHost`, and each cell's Tag holds its position in `_loadedNodes`. ClearPictureFlow
' returns the cells to `_pictureCellPool` before RebuildPictureItems lays them out again, and
' SetPictureEditing rebuilds the file's artwork list after each picture edit.
Imports MusicBee.Media

Partial Friend NotInheritable Class TagEditorPanel2
    Inherits ThemedUserControl

    ''' <summary>
    ''' Track being edited. Every handler here reads from it or writes to it.
    ''' </summary>
    Private _mediaFile As MediaFile
    ''' <summary>
    ''' When True, the sort-values dialog also receives this track, and SetPictureEditing mirrors
    ''' the edit flag onto the artwork check boxes.
    ''' </summary>
    Private _includeCurrentFile As Boolean
    ''' <summary>
    ''' Passed to SetSortControlsEnabled and SetPictureControlsEnabled to lock or unlock editing.
    ''' </summary>
    Private _isEditable As Boolean
    ''' <summary>
    ''' Cell whose primary check box is ticked. ClearPictureFlow resets it to Nothing, and
    ''' RebuildPictureItems sets it to the first cell.
    ''' </summary>
    Private _selectedPictureCell As Control
    ''' <summary>
    ''' Set only by SetPictureEditing and ClearPictureFlow.
    ''' </summary>
    Private _picturesEdited As Boolean
    Private _picturesApplied As Boolean
    ''' <summary>
    ''' Gate for change handlers. RefreshSortBoxes saves it and clears it so that filling a box does
    ''' not write back into the track.
    ''' </summary>
    Private _eventsEnabled As Boolean
    ''' <summary>
    ''' Reset to 0 whenever the picture cells are cleared.
    ''' </summary>
    Private _pictureRow As Int32
    Private ReadOnly _sortingPage As FocusTabPage
    Private ReadOnly _artworkCheck As CheckBoxControl2
    Private ReadOnly _storedArtist As TextBoxControl
    Private ReadOnly _storedAlbumArtist As TextBoxControl
    Private ReadOnly _genreBox As TextBoxControl
    Private _tagScrollHost As ScrollHost
    Private ReadOnly _titleBox As TextBoxControl
    Private ReadOnly _customSortLabel As TextLabel
    ''' <summary>
    ''' Error text shown beside a sort box whose tag code is in `_changedTags`.
    ''' </summary>
    Private ReadOnly _sortConflictMessage As String
    ''' <summary>
    ''' Picture category choices built by LoadPictures. Unknown with an empty label is always first.
    ''' </summary>
    Private _pictureCategories As List(Of EnumLabel)
    ''' <summary>
    ''' Reset to 0 by ClearPictureFlow.
    ''' </summary>
    Private _pictureCellCount As Int32
    ''' <summary>
    ''' Cells removed from `_pictureHost` have their image cleared and are kept here for reuse.
    ''' </summary>
    Private ReadOnly _pictureCellPool As List(Of ThemedUserControl)
    Private ReadOnly _pictureHost As ScrollHost

    ''' <summary>
    ''' Commits the language box only when validation reports ValidationFlag.Changed.
    ''' </summary>
    Private Sub SaveLanguage(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.Changed) Then ApplyTagValue(TagCode.Language, _languageBox.Text)
    End Sub

    ''' <summary>
    ''' Number of tag rows shown at once: 8 in the content pane layout, 12 in other layouts.
    ''' OnPictureScroll and ScrollToFocusedRow both depend on it.
    ''' </summary>
    Private Function GetVisibleRowCount() As Int32
        If _placement <> PanelPlacement.ContentPane Then Return 12

        Return 8
    End Function

    ''' <summary>
    ''' Shows a window of the 16 tag rows starting at e.NewValue: rows above or below the window are
    ''' disabled, and rows inside it are stacked from a top offset of 14. Example in the content
    ''' pane: NewValue 3 disables rows 0–2 and 11–15, and places row 3 at 14, row 4 at 14 plus one
    ''' row height, and so on through row 10. NewValue plus the visible row count must stay at or
    ''' below 16 so the third loop stays inside the arrays.
    ''' </summary>
    Private Sub OnPictureScroll(sender As Object, e As ScrollEventArgs)
        ' ScrollToFocusedRow uses the same row pitch, so the two calculations have to stay in
        ' step.
        Dim rowHeight As Int32 = TextBoxControl.ajxq + 2

        For index As Int32 = 0 To e.NewValue - 1
            _leftLabels(index).SetEnabled(False)
            _rightControls(index).SetEnabled(False)
        Next

        ' Loop upper bound 15 assumes `_leftLabels` and `_rightControls` hold 16 entries.
        For index As Int32 = e.NewValue + GetVisibleRowCount() To 15
            _leftLabels(index).SetEnabled(False)
            _rightControls(index).SetEnabled(False)
        Next

        For index As Int32 = e.NewValue To e.NewValue + GetVisibleRowCount() - 1
            _leftLabels(index).TopEdge = 14 + ((index - e.NewValue) * rowHeight)
            _leftLabels(index).SetEnabled(True)
            _rightControls(index).TopEdge = 14 + ((index - e.NewValue) * rowHeight)
            _rightControls(index).SetEnabled(True)
        Next
    End Sub

    ''' <summary>
    ''' Fills a combo box's autocomplete list. For any field other than AppSettings2.SubGenreTag, it
    ''' loads AppState.hsq once in Append mode and then stops. For the sub-genre field, it uses
    ''' Suggest mode and rebuilds the list from the genre box's current text.
    ''' </summary>
    Private Sub UpdateSortSuggestions(sender As Object, e As EventArgs)
        Dim box As ComboBoxControl = CType(sender, ComboBoxControl)
        Dim values As String()
        Dim fieldCode As TagCode = DirectCast(box.Tag, TagCode)

        If fieldCode <> AppSettings2.SubGenreTag Then
            ' `box.sjf` is Nothing only on the first call for this box, so the load and the Return
            ' happen once per box.
            If box.sjf Is Nothing Then
                box.sjf = AppState.hsq(fieldCode)
                box.slu(box.sjf)
                box.aohx = AutoCompleteMode.Append
                box.sko()
                Return
            End If
        Else
            If box.sjf Is Nothing Then
                box.aohx = AutoCompleteMode.Suggest
                box.sjf = AppState.hsq(fieldCode)
                box.sko()
            End If

            ' `_cachedText` holds the genre text the list was last built from, so the list is
            ' rebuilt only when the genre text has changed.
            If _genreBox.Text <> _cachedText Then
                _cachedText = _genreBox.Text

                ' Case-insensitive, so values differing only in case collapse to one entry.
                Dim uniqueValues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                ' Each listed genre is expanded through TagHierarchyManager.GetSplitValues, and
                ' the union of all results becomes the suggestion list.
                For Each item As String In TextUtilities.SplitList(_cachedText)
                    uniqueValues.UnionWith(TagHierarchyManager.GetSplitValues(item))
                Next

                ' With no values, Count − 1 is −1, which yields an empty array. The Else branch
                ' below then falls back to the full `box.sjf` list.
                values = New String(uniqueValues.Count - 1) {}
                uniqueValues.CopyTo(values, 0)
                Array.Sort(values, AppEnvironment.PathComparer)

                ' The list replacement (slu) sits between these calls and slr. A new list call
                ' belongs inside that bracket.
                box.slq()
                box.sls()

                If values.Length > 0 Then
                    box.slu(values)
                Else
                    box.slu(box.sjf)
                End If

                box.slr()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes on every text change, but only while `_eventsEnabled` is True, so text filled in by
    ''' code is not saved.
    ''' </summary>
    Private Sub OnTagTextChanged(sender As Object, e As EventArgs)
        If _eventsEnabled Then
            Dim field As TooltipControl = CType(sender, TooltipControl)

            ApplyTagValue(DirectCast(field.Tag, TagCode), field.Text)
        End If
    End Sub

    ''' <summary>
    ''' Commits on leave whenever e.IsChanged() reports any change. SaveTagOnValidate, by contrast,
    ''' requires ValidationFlag.Changed.
    ''' </summary>
    Private Sub SaveTagOnLeave(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged() Then
            Dim field As TooltipControl = CType(sender, TooltipControl)

            ApplyTagValue(DirectCast(field.Tag, TagCode), field.Text)
        End If
    End Sub

    ''' <summary>
    ''' Fills `ajxs` from AppState.hsq for the box's TagCode, only the first time the box needs it.
    ''' </summary>
    Private Sub EnsureTagText(sender As Object, e As EventArgs)
        Dim box As TextBoxControl = CType(sender, TextBoxControl)

        If box.ajxs Is Nothing Then box.ajxs = AppState.hsq(DirectCast(box.Tag, TagCode))
    End Sub

    ''' <summary>
    ''' Keeps keyboard focus visible in the content pane layout. The target row is the row after the
    ''' sender's row on Tab and the row before it otherwise. If the target is above the view (and
    ''' not negative), it is scrolled to the top. If it is past the last visible row (and below 16),
    ''' the view moves down one row. Example with a row pitch of 22 at scroll 0: Tab from row 7
    ''' gives row 8; 8 × 22 = 176, which is at least 0 + 8 × 22, so the scroll becomes 22.
    ''' </summary>
    Private Sub ScrollToFocusedRow(sender As Object, e As KeyCancelEventArgs)
        If _placement = PanelPlacement.ContentPane Then
            Dim row As Int32 = TagReader.MediaCatalog.CustomTags.gma(DirectCast(CType(sender, TooltipControl).Tag, TagCode))

            If e.Key = Keys.Tab Then
                row += 1
            Else
                row -= 1
            End If

            Dim rowHeight As Int32 = TextBoxControl.ajxq + 2

            If row * rowHeight < _tagScrollHost.VerticalScrollPosition Then
                If row >= 0 Then
                    _tagScrollHost.VerticalScrollPosition = row * rowHeight
                    Return
                End If
            ElseIf row * rowHeight >= _tagScrollHost.VerticalScrollPosition + GetVisibleRowCount() * rowHeight AndAlso row < 16 Then
                _tagScrollHost.VerticalScrollPosition += rowHeight
            End If
        End If
    End Sub

    Private Sub SaveTagOnValidate(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.Changed) Then
            Dim box As TextBoxControl = CType(sender, TextBoxControl)

            ApplyTagValue(DirectCast(box.Tag, TagCode), box.Text)
        End If
    End Sub

    ''' <summary>
    ''' Opens the artist editor 80 pixels left of and 120 above the mouse. On OK it marks the panel
    ''' dirty and reads the edited value back from `_mediaFile` before applying it.
    ''' </summary>
    Private Sub EditTagValue(sender As Object, e As EventArgs)
        Dim field As TagCode = DirectCast(CType(sender, HoverButton).Tag, TagCode)

        _artistEditor = New ArtistEditorDialog(New Point(MousePosition.X - 80, MousePosition.Y - 120), _mediaFile, field, AppState.hsq(field))

        Try
            If _artistEditor.ShowDialog(Me) = DialogResult.OK Then
                SetDirty(True)

                Dim value As String = _mediaFile.GetTagValue(field)

                ' The TagReader.MediaCatalog.CustomTags.gks field is stored with "; " collapsed to
                ' ";" while its row still displays the value as read. For example, "A; B" is
                ' stored as "A;B" but shown as "A; B".
                If field <> TagReader.MediaCatalog.CustomTags.gks Then
                    ApplyTagValue(field, value)
                    Return
                End If

                ApplyTagValue(field, value.Replace("; ", ";"))
                _rightControls(TagReader.MediaCatalog.CustomTags.gma(field)).Text = value
            End If
        Finally
            _artistEditor.Dispose()
            _artistEditor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds the sort controls for one of two layouts. In SameTab they join `_sortControlList` and
    ''' each sort label gets its field name plus ":" (lowercased when Localiser.agbl is set).
    ''' Otherwise they go on `_sortingPage` with "sort as:" labels. Both layouts then share
    ''' captions, tag codes, tab order and handlers.
    ''' </summary>
    Private Sub InitializeSortControls()
        If _placement = PanelPlacement.SameTab Then
            _sortControlList.AddRange(New TooltipControl() {_titleSortLabel, _titleSortBox, _albumSortLabel, _albumSortBox, _albumArtistSortLabel, _albumArtistSortBox, _artistSortLabel, _artistSortBox, _composerSortLabel, _composerSortBox})
            _titleSortLabel.Text = Localiser.GetFieldLabel(TagCode.SortTitle, "sort title")
            _albumSortLabel.Text = Localiser.GetFieldLabel(TagCode.SortAlbum, "sort album")
            _albumArtistSortLabel.Text = Localiser.GetFieldLabel(TagCode.SortAlbumArtist, "sort album artist")
            _artistSortLabel.Text = Localiser.GetFieldLabel(TagCode.SortArtist, "sort artist")
            _composerSortLabel.Text = Localiser.GetFieldLabel(TagCode.SortComposer, "sort composer")

            For Each caption As CheckBoxControl2 In New CheckBoxControl2() {_titleSortLabel, _albumSortLabel, _albumArtistSortLabel, _artistSortLabel, _composerSortLabel}
                With caption
                    .Text &= ":"
                    ' Lowercasing runs after the colon is appended, so the whole caption is
                    ' lowercased.
                    If Localiser.agbl Then .Text = .Text.ToLower
                End With
            Next
        Else
            ' The page sits at 4,23 and is 562 wide; its height is the panel height minus one
            ' scaled line height and a 12 pixel margin.
            _sortingPage.Bounds = New Rectangle(4, 23, 562, Height - DisplayScale.LineHeight - 12)
            _sortingPage.Text = Localiser.GetText("Tag.ctl.Sorting", "Sorting")

            Dim sortAsText As String = Localiser.GetText("Tag.ctl.sortas", "sort as:")

            _titleSortLabel.Text = sortAsText
            _albumSortLabel.Text = sortAsText
            _albumArtistSortLabel.Text = sortAsText
            _artistSortLabel.Text = sortAsText
            _composerSortLabel.Text = sortAsText
        End If

        _enableCustomSortCheck.Text = Localiser.GetText("Tag.ctl.enacusso", "enable custom sorting - use ""sort as"" values when sorting")
        _trackTitleLabel.Text = Localiser.GetText("Tag.ctl.trti", "track title:")
        ' Each sort label and sort box carries its TagCode in Tag. The shared handlers read it
        ' back with DirectCast.
        _titleSortLabel.Tag = TagCode.SortTitle
        _titleSortBox.Tag = TagCode.SortTitle
        _albumLabel.Text = Localiser.GetText("Tag.ctl.album:", "album:")
        _albumBox.ajxu = True
        _albumBox.ajxv = AutoCompleteMode.Suggest
        _albumSortLabel.Tag = TagCode.SortAlbum
        _albumSortBox.Tag = TagCode.SortAlbum
        _albumArtistLabel.Text = Localiser.GetText("Tag.ctl.alar", "album artist:")
        _albumArtistBox.ajxu = True
        _albumArtistBox.ajxv = AutoCompleteMode.Suggest
        _albumArtistSortLabel.Tag = TagCode.SortAlbumArtist
        _albumArtistSortBox.Tag = TagCode.SortAlbumArtist
        _errorProvider.SetIconAlignment(_albumArtistSortBox, ErrorIconAlignment.MiddleRight)
        _artistLabel.Text = Localiser.GetText("Tag.ctl.artist:", "artist:")
        ' The artist box shares `ajxs` and `aokn` with `_storedArtist`, and the composer box
        ' shares `ajxs` with `_composerLabel`, so both boxes reuse those lists.
        _artistBox.ajxs = _storedArtist.ajxs
        _artistBox.ajxt = True
        _artistBox.ajxu = True
        _artistBox.ajxv = AutoCompleteMode.Suggest
        _artistBox.aokn = _storedArtist.aokn
        _artistSortLabel.Tag = TagCode.SortArtist
        _artistSortBox.Tag = TagCode.SortArtist
        _errorProvider.SetIconAlignment(_artistSortBox, ErrorIconAlignment.MiddleRight)
        _composerCaption.Text = Localiser.GetText("Tag.ctl.composer:", "composer:")
        _composerBox.ajxs = _composerLabel.ajxs
        _composerBox.ajxu = True
        _composerBox.ajxv = AutoCompleteMode.Suggest
        _composerSortLabel.Tag = TagCode.SortComposer
        _composerSortBox.Tag = TagCode.SortComposer
        _errorProvider.SetIconAlignment(_composerSortBox, ErrorIconAlignment.MiddleRight)
        _customSortLabel.Text = Localiser.GetText("Tag.msg.Etsvfiaoc", "custom sort values for individual artists and composers:")
        _editSortValuesButton.Text = Localiser.GetText("Tag.msg.EditInd", "Edit Custom Sort Values...")
        ' Button width is the measured caption width in the small font plus 10 scaled pixels. Its
        ' height is the compact button height plus 2 scaled pixels.
        _editSortValuesButton.Dimensions = New Size(TextRenderHelper.MeasureText(_editSortValuesButton.Text, Fonts.SmallFont).Width + DisplayScale.ScaleTable(10), MessageButton.CompactHeight + DisplayScale.ScaleTable(2))
        _editSortValuesButton.Font = Fonts.SmallFont

        ' Listed in reverse tab order. The loop below gives index i a TabIndex of 100 − i, so
        ' `_enableCustomSortCheck` (index 22) gets 78 and `_editSortValuesButton` (index 0) gets
        ' 100. Tab therefore runs from the check box, through title, album, album artist, artist
        ' and composer, to the button.
        _sortControlsAll = New TooltipControl() {_editSortValuesButton, _customSortLabel, _composerSortBox, _composerSortLabel, _composerBox, _composerCaption, _artistSortBox, _artistSortLabel, _artistBox, _artistLabel, _albumArtistSortBox, _albumArtistSortLabel, _albumArtistBox, _albumArtistLabel, _albumSortBox, _albumSortLabel, _albumBox, _albumLabel, _titleSortBox, _titleSortLabel, _titleBox, _trackTitleLabel, _enableCustomSortCheck}

        For index As Int32 = _sortControlsAll.Length - 1 To 0 Step -1
            _sortControlsAll(index).TabIndex = 100 - index
        Next

        AddHandler _enableCustomSortCheck.Click, AddressOf OnSortCheckClick

        ' Handlers passed to `ajyk` react to each edit and check `_eventsEnabled`. Handlers passed
        ' to `ajym` check e.IsChanged() and commit with ApplyTagValue.
        _titleBox.ajym(New TextBoxControl.clc(AddressOf OnTitleValidated))
        _titleSortBox.ajyk(New TextBoxControl.CellEditHandler(AddressOf OnTitleSortChanged))
        _titleSortBox.ajym(New TextBoxControl.clc(AddressOf OnTitleSortLeave))
        AddHandler _albumBox.Enter, AddressOf OnAlbumEnter
        _albumBox.ajym(New TextBoxControl.clc(AddressOf OnAlbumValidated))

        ' Album sort edit: drops SortAlbum from `_explicitTags`, writes the tag, and keeps
        ' `_albumSortOverrides` keyed by album name. An empty sort value removes the key; any
        ' other value replaces it. The dictionary is created from TrackComparer.alcz on first use.
        _albumSortBox.ajyk(New TextBoxControl.CellEditHandler(Sub(sender As Object, e As TrackChangedEventArgs)
                                                                  If _eventsEnabled Then
                                                                      _explicitTags.Remove(TagCode.SortAlbum)
                                                                      _mediaFile.SetTagValue(TagCode.SortAlbum, _albumSortBox.Text)
                                                                      If _albumSortOverrides Is Nothing Then _albumSortOverrides = TrackComparer.alcz()

                                                                      If _albumSortBox.Text.Length = 0 Then
                                                                          _albumSortOverrides.Remove(_albumBox.Text)
                                                                      Else
                                                                          _albumSortOverrides(_albumBox.Text) = _albumSortBox.Text
                                                                      End If

                                                                      RefreshSortBoxes(ValidationFlag.Changed)
                                                                  End If
                                                              End Sub))
        ' On leave, commits the raw SortAlbum tag held in `_mediaFile`, then recomputes the sort
        ' error marks.
        _albumSortBox.ajym(New TextBoxControl.clc(Sub(sender As Object, e As TrackChangedEventArgs)
                                                      If e.IsChanged() Then
                                                          ApplyTagValue(TagCode.SortAlbum, _mediaFile.GetRawTag(TagCode.SortAlbum))
                                                          RefreshSortErrors()
                                                      End If
                                                  End Sub))

        AddHandler _albumArtistBox.Enter, AddressOf OnAlbumArtistEnter
        _albumArtistBox.ajym(New TextBoxControl.clc(AddressOf OnAlbumArtistValidated))

        ' Album artist sort values share `_artistSortOverrides` with artists, keyed by the album
        ' artist name. A value set here therefore also applies to an artist of the same name.
        _albumArtistSortBox.ajyk(New TextBoxControl.CellEditHandler(Sub(sender As Object, e As TrackChangedEventArgs)
                                                                        If _eventsEnabled Then
                                                                            _explicitTags.Remove(TagCode.SortAlbumArtist)
                                                                            _mediaFile.SetTagValue(TagCode.SortAlbumArtist, _albumArtistSortBox.Text)
                                                                            EnsureSortOverrides()

                                                                            If _albumArtistSortBox.Text.Length = 0 Then
                                                                                _artistSortOverrides.Remove(_albumArtistBox.Text)
                                                                            Else
                                                                                _artistSortOverrides(_albumArtistBox.Text) = _albumArtistSortBox.Text
                                                                            End If

                                                                            RefreshSortBoxes(ValidationFlag.Changed)
                                                                        End If
                                                                    End Sub))
        _albumArtistSortBox.ajym(New TextBoxControl.clc(Sub(sender As Object, e As TrackChangedEventArgs)
                                                            If e.IsChanged() Then
                                                                ApplyTagValue(TagCode.SortAlbumArtist, _mediaFile.GetRawTag(TagCode.SortAlbumArtist))
                                                                RefreshSortErrors()
                                                            End If
                                                        End Sub))

        AddHandler _artistBox.Enter, AddressOf OnArtistEnter
        _artistBox.ajym(New TextBoxControl.clc(AddressOf OnArtistValidated))

        _artistSortBox.ajyk(New TextBoxControl.CellEditHandler(AddressOf OnArtistSortChanged))
        _artistSortBox.ajym(New TextBoxControl.clc(AddressOf OnArtistSortLeave))

        AddHandler _composerBox.Enter, AddressOf OnComposerEnter
        _composerBox.ajym(New TextBoxControl.clc(AddressOf OnComposerValidated))

        ' Composer sort edit. When the composer name matches the artist or album artist
        ' (case-insensitive), the key gets the "composer:" prefix so the composer's value does not
        ' overwrite theirs. Otherwise any old prefixed entry is removed and the plain name is
        ' used. Example: composer "Bach" with artist "Bach" stores under "composer:Bach".
        _composerSortBox.ajyk(New TextBoxControl.CellEditHandler(Sub(sender As Object, e As TrackChangedEventArgs)
                                                                     If _eventsEnabled Then
                                                                         _explicitTags.Remove(TagCode.SortComposer)

                                                                         _mediaFile.SetTagValue(TagCode.SortComposer, _composerSortBox.Text)
                                                                         EnsureSortOverrides()
                                                                         Dim overrideKey As String = _composerBox.Text

                                                                         If String.Compare(_composerBox.Text, _artistBox.Text, StringComparison.OrdinalIgnoreCase) = 0 OrElse String.Compare(_composerBox.Text, _albumArtistBox.Text, StringComparison.OrdinalIgnoreCase) = 0 Then
                                                                             overrideKey = "composer:" & overrideKey
                                                                         Else
                                                                             _artistSortOverrides.Remove("composer:" & _composerBox.Text)
                                                                         End If

                                                                         If _composerSortBox.Text.Length = 0 Then
                                                                             _artistSortOverrides.Remove(overrideKey)
                                                                         Else
                                                                             _artistSortOverrides(overrideKey) = _composerSortBox.Text
                                                                         End If

                                                                         RefreshSortBoxes(ValidationFlag.Changed)
                                                                     End If
                                                                 End Sub))
        _composerSortBox.ajym(New TextBoxControl.clc(AddressOf OnComposerSortLeave))

        ' Only the separate sorting page writes the main fields from these boxes. In SameTab the
        ' boxes get no change handlers here.
        If _placement <> PanelPlacement.SameTab Then
            _titleBox.ajyk(New TextBoxControl.CellEditHandler(AddressOf OnTitleChanged))
            _albumBox.ajyk(New TextBoxControl.CellEditHandler(AddressOf OnAlbumChanged))
            _albumArtistBox.ajyk(New TextBoxControl.CellEditHandler(AddressOf OnAlbumArtistChanged))
            _artistBox.ajyk(New TextBoxControl.CellEditHandler(AddressOf OnArtistChanged))

            ' Keeps `_composerLabel` in step with the sorting page's composer box before writing
            ' the Composer tag.
            _composerBox.ajyk(New TextBoxControl.CellEditHandler(Sub(sender As Object, e As TrackChangedEventArgs)
                                                                     If _eventsEnabled Then _
                                                                     _composerLabel.Text = _composerBox.Text : _mediaFile.SetTagValue(TagCode.Composer, _composerBox.Text) : RefreshSortBoxes(ValidationFlag.Changed)
                                                                 End Sub))
        End If

        ' Opens the sort-values form 30 pixels inside the parent form's corner, with the selected
        ' tracks (plus this track when `_includeCurrentFile`) and the shared override dictionary.
        ' On OK, artist, album artist and composer are reapplied, the boxes are refreshed, and all
        ' three error marks are cleared.
        AddHandler _editSortValuesButton.Click, Sub(sender As Object, e As EventArgs)
                                                    Dim origin As Point = ParentForm.Location

                                                    EnsureSortOverrides()

                                                    Dim tracks As List(Of MediaFile) = New List(Of MediaFile)(_selectedTracks)

                                                    If _includeCurrentFile Then tracks.Add(_mediaFile)

                                                    _sortAsForm = New SortAsForm(New Point(origin.X + 30, origin.Y + 30), tracks, _artistSortOverrides)

                                                    Using _sortAsForm
                                                        If _sortAsForm.ShowModal(Me) = DialogOutcome.OK Then
                                                            ' Looks up the new sort value for one field pair.
                                                            ' For composer it tries the "composer:" key first,
                                                            ' then the plain name; a missing entry counts as "".
                                                            Dim applyValue As FieldPairHandler = Sub(sourceBox As TextBoxControl, sourceCode As TagCode, sortBox As TextBoxControl, sortCode As TagCode)
                                                                                                     Dim sortValue As String = Nothing

                                                                                                     If sourceCode = TagCode.Composer Then
                                                                                                         If Not _artistSortOverrides.TryGetValue("composer:" & sourceBox.Text, sortValue) AndAlso Not _artistSortOverrides.TryGetValue(sourceBox.Text, sortValue) Then sortValue = ""
                                                                                                     ElseIf Not _artistSortOverrides.TryGetValue(sourceBox.Text, sortValue) Then
                                                                                                         sortValue = ""
                                                                                                     End If

                                                                                                     ' Rewrites only a sort tag the track already has
                                                                                                     ' that now differs case-insensitively. A track
                                                                                                     ' without that sort tag gets none added.
                                                                                                     If _mediaFile.HasTagValue(sortCode) AndAlso String.Compare(_mediaFile.GetRawTag(sortCode), sortValue, StringComparison.OrdinalIgnoreCase) <> 0 Then
                                                                                                         ' Clearing `_eventsEnabled` keeps the sort box
                                                                                                         ' change handlers from writing into the overrides
                                                                                                         ' again while the value is applied.
                                                                                                         _eventsEnabled = False
                                                                                                         ApplyTagValue(sortCode, sortValue)
                                                                                                         _eventsEnabled = True
                                                                                                     End If
                                                                                                 End Sub

                                                            applyValue.Invoke(_artistBox, TagCode.Artist, _artistSortBox, TagCode.SortArtist)
                                                            applyValue.Invoke(_albumArtistBox, TagCode.AlbumArtist, _albumArtistSortBox, TagCode.SortAlbumArtist)
                                                            applyValue.Invoke(_composerBox, TagCode.Composer, _composerSortBox, TagCode.SortComposer)

                                                            RefreshSortBoxes(ValidationFlag.Changed)

                                                            _errorProvider.SetError(_artistSortBox, "")
                                                            _errorProvider.SetError(_albumArtistSortBox, "")
                                                            _errorProvider.SetError(_composerSortBox, "")
                                                        End If
                                                    End Using

                                                    ' The Using block has already disposed the form; the
                                                    ' field is cleared so no disposed form stays
                                                    ' referenced.
                                                    _sortAsForm = Nothing
                                                End Sub
    End Sub

    ''' <summary>
    ''' Syncs the enable check box with the setting. On the first call in a non-SameTab layout, it
    ''' moves every sort control onto `_sortingPage`, wires it, and sets `_sortControlsAll` to
    ''' Nothing so the move happens once.
    ''' </summary>
    Private Sub AttachSortControls()
        _enableCustomSortCheck.Checked = Not Settings.SortMappingSettings.DisableSortAsTags
        If _sortControlsAll IsNot Nothing AndAlso _placement <> PanelPlacement.SameTab Then
            _sortingPage.Controls.AddRange(_sortControlsAll)
            _sortControlsAll = Nothing
            TooltipControl.MarkSuppressedTree(_sortingPage)
            WireControls(_sortingPage.Controls)
        End If
    End Sub

    ''' <summary>
    ''' Once AttachSortControls has run, `_sortControlsAll` is Nothing. This therefore disposes only
    ''' controls that were never placed on the sorting page.
    ''' </summary>
    Private Sub DisposeSortControls()
        If _sortControlsAll IsNot Nothing Then

            For Each sortControl As TooltipControl In _sortControlsAll
                sortControl.Dispose()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unchecks every check box on the sorting page, then restores `_enableCustomSortCheck` from
    ''' the setting. That order matters because the loop also clears that check box. Finally it
    ''' applies `_isEditable` to all sort controls.
    ''' </summary>
    Private Sub ApplyEnabledState()
        If _placement <> PanelPlacement.SameTab Then
            For Each child As Control In _sortingPage.Controls
                Dim check As CheckBoxControl2 = TryCast(child, CheckBoxControl2)

                If check IsNot Nothing Then check.Checked = False
            Next

            _enableCustomSortCheck.Checked = Not Settings.SortMappingSettings.DisableSortAsTags
        End If

        SetSortControlsEnabled(_isEditable)
    End Sub

    ''' <summary>
    ''' With both dictionaries set to Nothing, RefreshSortErrors falls back to TrackComparer lookups
    ''' until an edit recreates them.
    ''' </summary>
    Private Sub ClearSortOverrides()
        _albumSortOverrides = Nothing
        _artistSortOverrides = Nothing
        ResetSortFields()
        RefreshSortErrors()
    End Sub

    ''' <summary>
    ''' Lazily creates the shared artist/composer override map from TrackComparer.alda.
    ''' </summary>
    Private Sub EnsureSortOverrides()
        If _artistSortOverrides Is Nothing Then _artistSortOverrides = TrackComparer.alda()
    End Sub

    ''' <summary>
    ''' Sets the error mark beside each of the artist, album artist and composer sort boxes.
    ''' Expected sort values come from `_artistSortOverrides` when it exists, otherwise from
    ''' TrackComparer.aldf (composer) or alde (others); a missing value counts as "".
    ''' </summary>
    Private Sub RefreshSortErrors()
        Dim updateError As FieldPairUpdateHandler = Sub(sourceBox As TextBoxControl, sourceCode As TagCode, sortBox As TextBoxControl, sortCode As TagCode)
                                                        If Settings.SortMappingSettings.DisableSortAsTags Then
                                                            _errorProvider.SetError(sortBox, "")
                                                        Else
                                                            Dim sortValue As String = Nothing

                                                            If _artistSortOverrides IsNot Nothing Then
                                                                If sourceCode = TagCode.Composer Then
                                                                    If Not _artistSortOverrides.TryGetValue("composer:" & sourceBox.Text, sortValue) AndAlso Not _artistSortOverrides.TryGetValue(sourceBox.Text, sortValue) Then sortValue = ""
                                                                ElseIf Not _artistSortOverrides.TryGetValue(sourceBox.Text, sortValue) Then
                                                                    sortValue = ""
                                                                End If
                                                            ElseIf sourceCode = TagCode.Composer Then
                                                                If Not TrackComparer.aldf(sourceBox.Text, sortValue) Then sortValue = ""
                                                            ElseIf Not TrackComparer.alde(sourceBox.Text, sortValue) Then
                                                                sortValue = ""
                                                            End If

                                                            ' A sort tag listed in `_changedTags` always shows
                                                            ' the conflict message, whatever its value.
                                                            If _changedTags.Contains(sortCode) Then
                                                                _errorProvider.SetError(sortBox, _sortConflictMessage)
                                                            ElseIf Not _mediaFile.HasTagValue(sortCode) OrElse (sortValue.Length = 0 AndAlso String.Compare(_mediaFile.GetTagValue(sortCode), _mediaFile.GetTagValue(sourceCode), StringComparison.OrdinalIgnoreCase) = 0) OrElse String.Compare(_mediaFile.GetTagValue(sortCode), sortValue, StringComparison.OrdinalIgnoreCase) = 0 OrElse sourceBox.Text.Length = 0 Then
                                                                _errorProvider.SetError(sortBox, "")
                                                            Else
                                                                _errorProvider.SetError(sortBox, _sortErrorPrefix & If(sortValue.Length = 0, Localiser.GetText("aSort.msg.null", "<no sort value>"), sortValue) & _sortErrorSuffix)
                                                            End If
                                                        End If
                                                    End Sub

        updateError.Invoke(_artistBox, TagCode.Artist, _artistSortBox, TagCode.SortArtist)
        updateError.Invoke(_albumArtistBox, TagCode.AlbumArtist, _albumArtistSortBox, TagCode.SortAlbumArtist)
        updateError.Invoke(_composerBox, TagCode.Composer, _composerSortBox, TagCode.SortComposer)
    End Sub

    ''' <summary>
    ''' Copies the stored main-tab values into the sorting page boxes, then refreshes the sort boxes
    ''' with ValidationFlag.Reset.
    ''' </summary>
    Private Sub ResetSortFields()
        _titleBox.Text = _storedTitle.Text
        _albumBox.Text = _storedAlbum.Text
        _albumArtistBox.Text = _storedAlbumArtist.Text
        _artistBox.Text = _storedArtist.Text
        _composerBox.Text = _composerLabel.Text
        RefreshSortBoxes(ValidationFlag.Reset)
    End Sub

    ''' <summary>
    ''' Refreshes the five sort boxes in the order title, album, album artist, artist, composer by
    ''' reusing one SortBoxRefresher, setting its TagCode and box before each call. Events stay off
    ''' throughout. The previous `_eventsEnabled` value is restored rather than True, so a call made
    ''' while events are already off leaves them off.
    ''' </summary>
    Private Sub RefreshSortBoxes(hint As ValidationFlag)
        Dim wasEnabled As Boolean = _eventsEnabled
        _eventsEnabled = False

        With New SortBoxRefresher With {._owner = Me, ._hint = hint}
            Dim refresh As MethodInvoker = AddressOf .UpdateField

            ._tagCode = TagCode.SortTitle
            ._field = _titleSortBox : refresh.Invoke()
            ._tagCode = TagCode.SortAlbum
            ._field = _albumSortBox : refresh.Invoke()
            ._tagCode = TagCode.SortAlbumArtist
            ._field = _albumArtistSortBox : refresh.Invoke()
            ._tagCode = TagCode.SortArtist
            ._field = _artistSortBox : refresh.Invoke()
            ._tagCode = TagCode.SortComposer
            ._field = _composerSortBox : refresh.Invoke()
        End With

        _eventsEnabled = wasEnabled
    End Sub

    Private Sub SetSortControlsEnabled(enabled As Boolean)
        _enableCustomSortCheck.SetEnabledState(enabled)

        _titleBox.SetEnabledState(enabled)
        _titleSortBox.SetEnabledState(enabled)

        _albumBox.SetEnabledState(enabled)
        _albumSortBox.SetEnabledState(enabled)

        _albumArtistBox.SetEnabledState(enabled)
        _albumArtistSortBox.SetEnabledState(enabled)

        _artistBox.SetEnabledState(enabled)
        _artistSortBox.SetEnabledState(enabled)

        _composerBox.SetEnabledState(enabled)
        _composerSortBox.SetEnabledState(enabled)

        _editSortValuesButton.SetEnabledState(enabled)
    End Sub

    ''' <summary>
    ''' Stores the inverse of the check box as DisableSortAsTags, resets the media file's artist and
    ''' album pools, then reports to StatusReporter with no view key.
    ''' </summary>
    Private Sub OnSortCheckClick(sender As Object, e As EventArgs)
        Settings.SortMappingSettings.DisableSortAsTags = Not _enableCustomSortCheck.Checked
        MediaFile.ResetArtistAndAlbumPools()
        StatusReporter.ioi(CType(Nothing, ViewKey))
    End Sub

    ''' <summary>
    ''' Mirrors the title into `_storedTitle` so the other copy matches, writes the tag, and
    ''' refreshes the sort boxes.
    ''' </summary>
    Private Sub OnTitleChanged(sender As Object, e As TrackChangedEventArgs)
        If _eventsEnabled Then
            _storedTitle.Text = _titleBox.Text
            _mediaFile.SetTagValue(TagCode.Title, _titleBox.Text)
            RefreshSortBoxes(ValidationFlag.Changed)
        End If
    End Sub

    Private Sub OnTitleSortChanged(sender As Object, e As TrackChangedEventArgs)
        If _eventsEnabled Then
            _explicitTags.Remove(TagCode.SortTitle)
            _mediaFile.SetTagValue(TagCode.SortTitle, _titleSortBox.Text)
            RefreshSortBoxes(ValidationFlag.Changed)
        End If
    End Sub

    ''' <summary>
    ''' Commits the raw SortTitle tag, then reruns the change handler to rewrite the tag and refresh
    ''' the boxes. Title has no override map, so no error marks are recomputed.
    ''' </summary>
    Private Sub OnTitleSortLeave(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged() Then
            ApplyTagValue(TagCode.SortTitle, _mediaFile.GetRawTag(TagCode.SortTitle))
            OnTitleSortChanged(Me, e)
        End If
    End Sub

    Private Sub OnAlbumChanged(sender As Object, e As TrackChangedEventArgs)
        If _eventsEnabled Then
            _storedAlbum.Text = _albumBox.Text
            _mediaFile.SetTagValue(TagCode.Album, _albumBox.Text)
            RefreshSortBoxes(ValidationFlag.Changed)
        End If
    End Sub

    Private Sub OnAlbumArtistChanged(sender As Object, e As TrackChangedEventArgs)
        If _eventsEnabled Then
            _storedAlbumArtist.Text = _albumArtistBox.Text
            ' Writes AlbumArtistTagged, not AlbumArtist.
            _mediaFile.SetTagValue(TagCode.AlbumArtistTagged, _albumArtistBox.Text)
            RefreshSortBoxes(ValidationFlag.Changed)
        End If
    End Sub

    Private Sub OnArtistChanged(sender As Object, e As TrackChangedEventArgs)
        If _eventsEnabled Then
            _storedArtist.Text = _artistBox.Text
            _mediaFile.SetTagValue(TagCode.Artist, _artistBox.Text)
            RefreshSortBoxes(ValidationFlag.Changed)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the album artist sort handler: clear the explicit flag, write the tag, then
    ''' add the override under the artist name, or remove it when the box is empty.
    ''' </summary>
    Private Sub OnArtistSortChanged(sender As Object, e As TrackChangedEventArgs)
        If _eventsEnabled Then
            _explicitTags.Remove(TagCode.SortArtist)

            _mediaFile.SetTagValue(TagCode.SortArtist, _artistSortBox.Text)
            EnsureSortOverrides()

            If _artistSortBox.Text.Length = 0 Then
                _artistSortOverrides.Remove(_artistBox.Text)
            Else
                _artistSortOverrides(_artistBox.Text) = _artistSortBox.Text
            End If

            RefreshSortBoxes(ValidationFlag.Changed)
        End If
    End Sub

    Private Sub OnArtistSortLeave(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged() Then
            ApplyTagValue(TagCode.SortArtist, _mediaFile.GetRawTag(TagCode.SortArtist))
            RefreshSortErrors()
        End If
    End Sub

    Private Sub OnComposerSortLeave(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged() Then
            ApplyTagValue(TagCode.SortComposer, _mediaFile.GetRawTag(TagCode.SortComposer))
            RefreshSortErrors()
        End If
    End Sub

    ''' <summary>
    ''' Places the picture host inside the artwork group when not in SameTab, and sets it to scroll
    ''' vertically by two text rows per wheel step. Builds the category list with Unknown first,
    ''' then each picture type 0–20 that has a non-empty name. A list position therefore need not
    ''' match the enum value.
    ''' </summary>
    Private Sub LoadPictures()
        If _placement <> PanelPlacement.SameTab Then _artworkGroup.Controls.Add(_pictureHost) : _artworkGroup.TabIndex = 2 : _artworkGroup.Text = Localiser.GetText("Tag.ctl.Artwork ", "Artwork ")
        _pictureHost.ScrollBarsMode = ScrollBars.Vertical
        _pictureHost.IsLocked = False
        _pictureHost.TabIndex = 1
        _pictureHost.WheelScrollLines = TextBoxControl.ajxq * 2

        _pictureHost.MarkSuppressed()

        _pictureCategories = New List(Of EnumLabel)
        _pictureCategories.Add(New EnumLabel(PictureType.Unknown, ""))

        For typeIndex As Int32 = 0 To 20
            Dim pictureKind As PictureType = CType(typeIndex, PictureType)
            Dim typeName As String = PictureInfo.GetPictureTypeName(pictureKind)

            If typeName.Length > 0 Then _pictureCategories.Add(New EnumLabel(pictureKind, typeName))
        Next
    End Sub

    Private Sub ReloadPictures()
        ClearPictureFlow()
    End Sub

    ''' <summary>
    ''' Walks the host's children from the end because RemoveAt shifts later indexes. Each cell's
    ''' image is cleared and the cell goes to `_pictureCellPool`, then selection and edit flags are
    ''' reset.
    ''' </summary>
    Private Sub ClearPictureFlow()
        _pictureRow = 0

        For index As Int32 = _pictureHost.Controls.Count - 1 To 0 Step -1
            Dim cell As ThemedUserControl = CType(_pictureHost.Controls(index), ThemedUserControl)

            _pictureHost.Controls.RemoveAt(index)
            CType(cell.Controls("picture"), ImageBox).Clear()
            _pictureCellPool.Add(cell)
        Next

        _pictureCellCount = 0

        _selectedPictureCell = Nothing
        _selectedPictureIndex = 0
        _picturesEdited = False
        _picturesApplied = False
    End Sub

    Private Sub SetPictureControlsEnabled(enabled As Boolean)
        For Each child As Control In _pictureHost.Controls
            child.Enabled = enabled
        Next
    End Sub

    ''' <summary>
    ''' Adds one cell per loaded picture plus one empty trailing cell (Nothing) for adding a
    ''' picture. For example, 3 pictures give 4 cells and a scroll height of 4 × `_pictureSpacing`.
    ''' The view scrolls to the top and the first cell becomes the selected cell. Call it after
    ''' ClearPictureFlow, otherwise cells accumulate.
    ''' </summary>
    Private Sub RebuildPictureItems()
        For Each picture As PictureInfo In _loadedNodes
            AddPictureItem(picture)
        Next

        AddPictureItem(Nothing)
        _pictureHost.VerticalScrollHeight = _pictureHost.Controls.Count * _pictureSpacing
        _pictureHost.VerticalScrollPosition = 0
        _selectedPictureCell = _pictureHost.Controls(0)
        SetPictureControlsEnabled(_isEditable)
    End Sub

    ''' <summary>
    ''' Rebuilds the track's artwork list: alxy first, then alxz for each loaded picture in
    ''' `_loadedNodes` order.
    ''' </summary>
    Private Sub RefreshArtworkStore()
        _mediaFile.Artwork.alxy()

        For index As Int32 = 0 To _loadedNodes.Count - 1
            _mediaFile.Artwork.alxz(_loadedNodes(index).Descriptor)
        Next
    End Sub

    Private Sub ShowPicture(picture As PictureInfo)
        Dim cell As Control = Nothing

        ' An index equal to the count means the empty trailing cell is selected, so the picture is
        ' appended; any other index replaces the picture in place.
        If _selectedPictureIndex = _loadedNodes.Count Then
            _loadedNodes.Add(picture)
            _mediaFile.Artwork.alxz(picture.Descriptor)
        Else
            _loadedNodes(_selectedPictureIndex) = picture
            _mediaFile.Artwork.alyc(_selectedPictureIndex, picture.Descriptor)
        End If

        _selectedPicture = picture

        ' Finds the cell whose Tag equals the selected index; such a cell must exist for the lines
        ' that follow.
        For Each child As Control In _pictureHost.Controls
            If DirectCast(child.Tag, Int32) = _selectedPictureIndex Then
                cell = child
                Exit For
            End If
        Next

        CType(cell.Controls("picture"), ImageBox).SetImageSnapshot(picture)

        Dim categoryBox As ComboBoxControl = CType(cell.Controls("pictureCategory"), ComboBoxControl)
        Dim typeName As String = PictureInfo.GetPictureTypeName(picture.Descriptor.vbd)

        ' The combo box shows the type name from the picture's descriptor, and is assigned only
        ' when its text differs.
        If categoryBox.Text <> typeName Then categoryBox.Text = typeName

        Dim primaryCheck As CheckBoxControl2 = CType(cell.Controls("primaryCheckBox"), CheckBoxControl2)

        If Not primaryCheck.Checked Then primaryCheck.Checked = True
    End Sub

    ''' <summary>
    ''' Returns Unknown when `box.aoie` is −1. Otherwise it casts the `amck` of the box's `aoif`
    ''' EnumLabel to a PictureType.
    ''' </summary>
    Private Function GetPictureCategory(box As ComboBoxControl) As PictureType
        If box.aoie = -1 Then
            Return PictureType.Unknown
        Else
            Return DirectCast(CType(box.aoif, EnumLabel).amck, PictureType)
        End If
    End Function

    ''' <summary>
    ''' Records the edit flag. When `_includeCurrentFile` is set, every cell's picture label and
    ''' `_artworkCheck` follow it. The track's artwork list is rebuilt in every case.
    ''' </summary>
    Private Sub SetPictureEditing(edited As Boolean)
        _picturesEdited = edited

        If _includeCurrentFile Then
            For Each child As Control In _pictureHost.Controls
                CType(child.Controls("pictureLabel"), CheckBoxControl2).Checked = edited
            Next

            _artworkCheck.Checked = edited
        End If

        RefreshArtworkStore()
    End Sub

    Private Sub OnPictureLabelChanged(sender As Object, e As EventArgs)
        SetPictureEditing(CType(sender, CheckBoxControl2).Checked)
    End Sub

    ''' <summary>
    ''' Acts only on a drop carrying `epy.ytw`. If AddOrUpdatePicture returns Nothing, the drop is
    ''' cancelled and the pictures are not flagged as edited.
    ''' </summary>
    Private Sub ValidatePictureDrop(sender As Object, e As ArtworkDropEventArgs)
        If e.rcw IsNot Nothing AndAlso e.rcw.epy.ytw IsNot Nothing Then
            Dim cell As Control = CType(sender, ImageBox).Parent

            If AddOrUpdatePicture(cell, e.rcw.epy, e.rcx, e.rcw) Is Nothing Then
                e.Cancel = True
                Return
            End If

            SetPictureEditing(True)
        End If
    End Sub

    Private Sub OnPictureCategoryChanged(sender As Object, e As EventArgs)
        Dim categoryBox As ComboBoxControl = CType(sender, ComboBoxControl)
        Dim cell As Control = categoryBox.Parent
        Dim cellIndex As Int32 = DirectCast(cell.Tag, Int32)

        ' Only cells backed by a loaded picture are updated; the empty trailing cell has an index
        ' equal to `_loadedNodes.Count`.
        If cellIndex < _loadedNodes.Count Then
            SetDirty(True)
            _loadedNodes(cellIndex).Descriptor.vbd = GetPictureCategory(categoryBox)
            DirectCast(cell.Controls("pictureCategoryLabel"), CheckBoxControl2).Checked = True
            SetPictureEditing(True)
        End If
    End Sub

    Private Sub OnPictureCommentChanged(sender As Object, e As TrackChangedEventArgs)
        If e.IsChanged(ValidationFlag.Changed) Then
            Dim commentBox As TextBoxControl = CType(sender, TextBoxControl)
            Dim cell As Control = commentBox.Parent
            Dim cellIndex As Int32 = DirectCast(cell.Tag, Int32)

            If cellIndex < _loadedNodes.Count Then
                SetDirty(True)
                Dim picture As PictureInfo = _loadedNodes(cellIndex)

                ' Trailing whitespace is dropped from the stored comment. The main artwork display
                ' is refreshed only when this picture is the selected one.
                picture.Descriptor.vbf = commentBox.Text.TrimEnd()

                If cellIndex = _selectedPictureIndex Then UpdateArtworkDisplay(picture)

                CType(cell.Controls("pictureCommentsLabel"), CheckBoxControl2).Checked = True
                SetPictureEditing(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no loaded pictures, the box stays checked and nothing else changes. Otherwise the
    ''' sender's cell becomes the only one with a ticked primary box, its picture becomes
    ''' `_selectedPicture` and is shown through SetArtwork, and the artwork is flagged as edited.
    ''' </summary>
    Private Sub SelectPicture(sender As Object, e As EventArgs)
        Dim primaryBox As CheckBoxControl2 = CType(sender, CheckBoxControl2)

        If _loadedNodes.Count = 0 Then
            primaryBox.Checked = True
        Else
            SetDirty(True)
            _selectedPictureCell = primaryBox.Parent
            primaryBox.Checked = True

            For Each child As Control In _pictureHost.Controls
                If child IsNot _selectedPictureCell Then
                    Dim primaryCheck As CheckBoxControl2 = CType(child.Controls("primaryCheckBox"), CheckBoxControl2)

                    If primaryCheck.Checked Then primaryCheck.Checked = False
                End If
            Next

            _selectedPictureIndex = DirectCast(_selectedPictureCell.Tag, Int32)
            _selectedPicture = _loadedNodes(_selectedPictureIndex)
            SetArtwork(_selectedPicture)
            _artworkCheck.Checked = True
            SetPictureEditing(True)
        End If
    End Sub
End Class
