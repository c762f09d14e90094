''' <summary>
''' Holds CD-ripping preferences as shared fields that Load fills from a settings reader and Save
''' writes back as XML elements, with enum values stored as integers and cast back on load. Next to
''' it is a dialog that maps custom tag names and virtual tag formulas; its row controls are kept in
''' a list and re-indexed as rows are added or removed, and its save routine rebuilds the custom tag
''' records and fifty virtual tag entries. A lock dialog either records lock settings or checks a
''' password to unlock. A structure packs a width and height into one 32-bit value, and a tree node
''' class carries text, image, value and children.
''' </summary>
Friend NotInheritable Class RipSettings
    Public Shared FolderPath As FolderPath
    Public Shared Codec As AudioFormat
    Public Shared EncodingCategory As EncodingPreset
    Public Shared Mode As ArtworkKind
    Public Shared AutoRipOnInsert As Boolean
    Public Shared CalcVolumeLeveling As Boolean
    Public Shared SearchInternetForArtwork As Boolean
    Public Shared AddToInbox As Boolean
    Public Shared SaveIndividualTracks As Boolean
    Public Shared TrackPreGapHandling As AddMode
    ''' <summary>
    ''' Both templates are created once with the class and only refilled through SetParts in Load,
    ''' so the same instances are used for the whole session.
    ''' </summary>
    Public Shared FilenameTemplate As New PathPattern
    Public Shared AlbumFilenameTemplate As New PathPattern
    Public Shared EjectCdOnCompletion As Boolean
    Public Shared PlaySoundOnCompletion As Boolean
    Public Shared PlaySoundUrl As FilePath2
    ''' <summary>
    ''' Cleared and refilled on every Load, so calling Load twice does not duplicate drive entries.
    ''' </summary>
    Public Shared DriveOptions As New List(Of LayoutOptions)

    ''' <summary>
    ''' Each setting is read by its own key, so the order of reads does not matter. Enum-typed
    ''' values arrive as integers and are cast back with CType, which matches the CInt writes in
    ''' Save.
    ''' </summary>
    Public Shared Sub Load(ByVal reader As SettingsReader)
        Mode = CType(reader.zob("RipMode"), ArtworkKind)
        Codec = CType(reader.zob("RipCodec"), AudioFormat)
        EncodingCategory = CType(reader.zob("RipEncodingCategory"), EncodingPreset)
        AutoRipOnInsert = reader.zny("RipAutoRipOnInsert")
        CalcVolumeLeveling = reader.zny("RipCalcVolumeLeveling")
        SearchInternetForArtwork = reader.zny("RipSearchInternetForArtwork")
        AddToInbox = reader.zny("RipAddToInbox")
        FolderPath = CType(reader.znw("RipFolderPath"), FolderPath)
        SaveIndividualTracks = reader.zny("RipSaveIndividualTracks")
        TrackPreGapHandling = CType(reader.zob("RipTrackPreGapHandling"), AddMode)
        Dim parts() As TagValue = reader.zop("RipFilenameTemplate.NamingRule")
        ' An empty naming rule, such as on first run, falls back to a default pattern: album
        ' artist, album, track number and title. The "\" separators split the path into folders,
        ' and the " " separator puts a space between number and title.
        If parts.Length = 0 Then
            parts = {New TagValue(MusicBee.Media.TagCode.AlbumArtist, "\"), New TagValue(MusicBee.Media.TagCode.Album, "\"), New TagValue(MusicBee.Media.TagCode.TrackNo, " "), New TagValue(MusicBee.Media.TagCode.TrackTitle)}
        End If
        FilenameTemplate.SetParts(parts, False)
        parts = reader.zop("RipAlbumFilenameTemplate.NamingRule")
        ' Same fallback for album-level files, which use only album artist and album.
        If parts.Length = 0 Then
            parts = {New TagValue(MusicBee.Media.TagCode.AlbumArtist, "\"), New TagValue(MusicBee.Media.TagCode.Album)}
        End If
        AlbumFilenameTemplate.SetParts(parts, False)
        EjectCdOnCompletion = reader.zny("RipEjectCdOnCompletion")
        PlaySoundOnCompletion = reader.zny("RipPlaySoundOnCompletion")
        PlaySoundUrl = New FilePath2(reader.znw("RipPlaySoundUrl"))
        DriveOptions.Clear()
        ' Each stored drive entry is a list of string pairs. The entry is passed back to the
        ' reader with fully qualified keys so that each field is looked up inside that entry only.
        For Each entry As List(Of StringPair) In reader.znv("RipDrives.RipDriveOptions")
            ' Argument order follows the element order written in Save: DriveIndex, Offset,
            ' MaxRipSpeed, then the five flags.
            DriveOptions.Add(New LayoutOptions(reader.zob("RipDrives.RipDriveOptions.DriveIndex", entry), reader.zob("RipDrives.RipDriveOptions.Offset", entry), reader.zob("RipDrives.RipDriveOptions.MaxRipSpeed", entry), reader.zny("RipDrives.RipDriveOptions.ApplyJitterCorrection", entry), reader.zny("RipDrives.RipDriveOptions.VerifyRip", entry), reader.zny("RipDrives.RipDriveOptions.ValidateAgainstAccurateRip", entry), reader.zny("RipDrives.RipDriveOptions.AlwaysShowAccurateRipResults", entry), reader.zny("RipDrives.RipDriveOptions.VerifyC2Errors", entry)))
        Next
    End Sub

    ''' <summary>
    ''' Writes enum fields as integers and paths as strings so that Load can cast them back. Drive
    ''' options are written as nested RipDrives/RipDriveOptions elements.
    ''' </summary>
    Public Shared Sub Save(ByVal writer As XmlSettingsWriter)
        writer.WriteElement("RipMode", CInt(Mode))
        writer.WriteElement("RipCodec", CInt(Codec))
        writer.WriteElement("RipEncodingCategory", CInt(EncodingCategory))
        writer.WriteElement("RipAutoRipOnInsert", AutoRipOnInsert)
        writer.WriteElement("RipCalcVolumeLeveling", CalcVolumeLeveling)
        writer.WriteElement("RipSearchInternetForArtwork", SearchInternetForArtwork)
        writer.WriteElement("RipAddToInbox", AddToInbox)
        writer.WriteElement("RipFolderPath", CStr(FolderPath))
        writer.WriteElement("RipSaveIndividualTracks", SaveIndividualTracks)
        writer.WriteElement("RipTrackPreGapHandling", CInt(TrackPreGapHandling))
        writer.WriteElement("RipFilenameTemplate", FilenameTemplate.Nodes)
        writer.WriteElement("RipAlbumFilenameTemplate", AlbumFilenameTemplate.Nodes)
        writer.WriteElement("RipEjectCdOnCompletion", EjectCdOnCompletion)
        writer.WriteElement("RipPlaySoundOnCompletion", PlaySoundOnCompletion)
        writer.WriteElement("RipPlaySoundUrl", CStr(PlaySoundUrl))
        ' With no drive options the RipDrives element is left out entirely. On reading, that gives
        ' an empty sequence, and the list stays empty.
        If DriveOptions.Count > 0 Then
            writer.WriteStartElement("RipDrives")
            For Each driveOption As LayoutOptions In DriveOptions
                writer.WriteStartElement("RipDriveOptions")
                ' The LayoutOptions members carry the drive values: Width holds the drive index,
                ' Height the offset, Margin the speed, and the Show* flags the five checks, in
                ' this order.
                writer.WriteElement("DriveIndex", driveOption.Width)
                writer.WriteElement("Offset", driveOption.Height)
                writer.WriteElement("MaxRipSpeed", driveOption.Margin)
                writer.WriteElement("ApplyJitterCorrection", driveOption.ShowHeader)
                writer.WriteElement("VerifyRip", driveOption.ShowFooter)
                writer.WriteElement("ValidateAgainstAccurateRip", driveOption.ShowBorder)
                writer.WriteElement("AlwaysShowAccurateRipResults", driveOption.ShowGrid)
                writer.WriteElement("VerifyC2Errors", driveOption.ShowScrollbar)
                ' Closes RipDriveOptions; the WriteEndElement after the loop closes RipDrives, so
                ' start and end calls must stay paired.
                writer.WriteEndElement()
            Next
            writer.WriteEndElement()
        End If
    End Sub

    Public Shared Function GetFolderPathOrDefault() As FolderPath
        ' An empty configured folder falls back to a "Ripped Files" path built from AppState.hrf.
        ' A non-empty folder is returned unchanged.
        GetFolderPathOrDefault = If(FolderPath.IsEmpty(), FolderPath.acpw(AppState.hrf, "Ripped Files"), FolderPath)
    End Function

    Public Shared Function GetCodec() As TrackInfo
        Return TagReader.gfz(Codec)
    End Function

    Public Shared Function GetEncodingSettings() As AlbumTrack
        ' Looks up the codec entry for the current Codec, then picks the tag matching
        ' EncodingCategory within it.
        Return TagReader.gfz(Codec).FindTag(EncodingCategory)
    End Function
End Class

Partial Friend NotInheritable Class TagMappingDialog
    Inherits DialogFormBase
    ''' <summary>
    ''' Set at the start of the save routine and not cleared by it.
    ''' </summary>
    Public IsSaving As Boolean
    ''' <summary>
    ''' Set by the save routine when a custom tag slot loses its record or a removed record came
    ''' back with different fields. glt is then called before returning.
    ''' </summary>
    Public RefreshRequired As Boolean
    ''' <summary>
    ''' Set only when a virtual tag formula's text form differs from the stored one.
    ''' </summary>
    Public MappingChanged As Boolean
    ''' <summary>
    ''' Vertical distance between rows; ShiftRow moves controls by this amount and ResizeBy grows or
    ''' shrinks the dialog by it.
    ''' </summary>
    Private ReadOnly rowHeight As Integer
    ''' <summary>
    ''' Number of live rows. It always matches rows.Count after add and remove, and it never drops
    ''' below one, because removal is refused at one row.
    ''' </summary>
    Private rowCount As Integer
    ''' <summary>
    ''' Ordered by on-screen position. Each row's Index and its KeyBox and button Tag values equal
    ''' its position in this list, and the handlers rely on that.
    ''' </summary>
    Private ReadOnly rows As List(Of TagRow)
    Private ReadOnly virtualTagNameBoxes() As TextBoxControl
    Private ReadOnly virtualTagFormulaBoxes() As TextBoxControl
    Private ReadOnly rowsPanel As ScrollHost
    Private ReadOnly label1 As TextLabel
    Private ReadOnly label2 As TextLabel
    Private ReadOnly label3 As TextLabel
    Private ReadOnly label4 As TextLabel
    Private ReadOnly label5 As TextLabel
    Private ReadOnly label6 As TextLabel
    Private ReadOnly label7 As TextLabel
    Private ReadOnly label8 As TextLabel
    Private ReadOnly label9 As TextLabel
    Private ReadOnly label10 As TextLabel
    Private ReadOnly button1 As MessageButton
    Private ReadOnly button2 As MessageButton
    Private ReadOnly button3 As MessageButton
    Private ReadOnly errorProvider As System.Windows.Forms.ErrorProvider

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The error provider is disposed before the base form is torn down, since it is attached
        ' to boxes on this form.
        errorProvider.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As System.EventArgs)
        ' Stores the current window rectangle under adly only after the handle exists, so that
        ' moves during construction are not recorded.
        If IsHandleCreated AndAlso adly IsNot Nothing Then DialogStateStore.SetState(Of System.Drawing.Rectangle)(adly, amne())
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        ' Assumes at least one row exists by the time the dialog is shown.
        rows(0).KeyBox.FocusControl()
    End Sub

    Private Sub AddRow()
        AddRow(rowCount)
    End Sub

    ''' <summary>
    ''' Rejects a key that names an active known tag. For a new name it pre-fills the row's other
    ''' five boxes, but only when all of them are empty, so values the user typed are never
    ''' overwritten.
    ''' </summary>
    Private Sub KeyBoxValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim row As TagRow
        Dim tagName As String
        Dim box As TextBoxControl = DirectCast(sender, TextBoxControl)
        ' Clears any earlier error first, so a corrected name loses its warning.
        errorProvider.SetError(box, "")
        box.ajyy()
        tagName = box.Text
        If tagName.Length > 0 Then
            Dim index As Integer
            Dim existing As ContactRecord
            ' Accepted when the name is absent from gku or present but inactive. The save routine
            ' stores user rows as inactive records, so re-entering an existing custom name passes.
            If Not TagReader.MediaCatalog.CustomTags.gku.TryGetValue(tagName, existing) OrElse Not existing.IsActive Then
                ' The key box Tag holds the row's list index; ShiftRow keeps it current.
                index = DirectCast(box.Tag, Integer)
                row = rows(index)
                If row.FrameIdBox.Text.Length = 0 AndAlso row.TertiaryBox.Text.Length = 0 AndAlso _
                    row.TagBox.Text.Length = 0 AndAlso row.SecondaryBox.Text.Length = 0 AndAlso row.DisplayBox.Text.Length = 0 Then
                    ' Example: key "Mood" fills the frame id box with "MOOD" and the other four
                    ' boxes with "Mood". On save, "MOOD" becomes "TXXX/MOOD".
                    row.FrameIdBox.Text = tagName.ToUpper()
                    row.TertiaryBox.Text = tagName
                    row.TagBox.Text = tagName
                    row.SecondaryBox.Text = tagName
                    row.DisplayBox.Text = tagName
                End If
            Else
                e.Cancel = True
                errorProvider.SetError(box, Localiser.GetText("cTag.msg.Ttniakctai", "That tag name is a known tag already implemented in MusicBee - choose another name"))
            End If
        End If
    End Sub

    Private Sub RowsPanelScroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs)
        rowsPanel.Invalidate()
    End Sub

    Private Sub RowNumbersPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Each row takes the box height plus 2 pixels, so the numbers line up with the scrolled
        ' text boxes.
        Dim lineHeight As Integer = TextBoxControl.ajxq + 2
        Dim bounds As New System.Drawing.Rectangle(DisplayScale.ScaleHorizontal(18), 0, DisplayScale.ScaleHorizontal(14), TextBoxControl.ajxq)
        Dim line As Integer = 0
        Do
            ' Mod binds tighter than subtraction, so y = line * lineHeight - (scroll Mod
            ' lineHeight). Example: lineHeight 22, scroll 50 gives first y = -6 and first number
            ' 50 \ 22 + 1 = 3.
            bounds.Y = line * lineHeight - rowsPanel.VerticalScrollPosition Mod lineHeight
            BarImageRenderer.SkinColors.xtr.xue.gzo(e.Graphics, (rowsPanel.VerticalScrollPosition \ lineHeight + line + 1).ToString(), Fonts.BaseFont, bounds, System.Drawing.ContentAlignment.MiddleRight, TextFlags.None, TextTrimming.None, 1.0)
            If line = 8 Then Return
            line += 1
        Loop
    End Sub

    Private Sub VirtualTagNameValidating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim box As TextBoxControl = DirectCast(sender, TextBoxControl)
        ' The name boxes carry a TagCode in Tag, while the formula boxes carry an Integer index.
        ' The two handlers must not be swapped.
        Dim tagCode As MusicBee.Media.TagCode = DirectCast(box.Tag, MusicBee.Media.TagCode)
        box.ajyy()
        errorProvider.SetError(box, "")
        ' IsNameAvailable receives the box's own tag code, so a box is checked against other names
        ' and not against itself.
        If Not TagCache.IsNameAvailable(box.Text, tagCode) Then
            e.Cancel = True
            errorProvider.SetError(box, Localiser.GetText("cTag.msg.Ttniakctai", "That tag name is a known tag already implemented in MusicBee - choose another name"))
        End If
    End Sub

    Private Sub VirtualTagFormulaChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        Dim box As TextBoxControl = DirectCast(sender, TextBoxControl)
        Dim index As Integer = DirectCast(box.Tag, Integer)
        Dim nameBox As Control = virtualTagNameBoxes(index)
        ' The formula error is shown on the matching name box, not on the formula box, and is
        ' cleared first so an emptied formula shows no error.
        errorProvider.SetError(nameBox, "")
        If box.Text.Length > 0 Then
            ' Validate returns Nothing when the formula is acceptable; any other value is the
            ' message to show.
            Dim message As String = NamingTemplate.Validate(box.Text, TagReader.MediaCatalog.TagRegistry.gkk(index))
            If message IsNot Nothing Then errorProvider.SetError(nameBox, message)
        End If
    End Sub

    Private Sub RemoveButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Removal is ignored when only one row remains, which keeps rows(0) valid for OnShown and
        ' AddButtonClick.
        If rowCount > 1 Then
            _presenter.SetDirty(True)
            ' The button Tag gives the row's current position, kept in step by ShiftRow.
            Dim index As Integer = CInt(DirectCast(sender, MessageButton).Tag)
            Dim row As TagRow = rows(index)
            row.KeyBox.Dispose()
            row.FrameIdBox.Dispose()
            row.DisplayBox.Dispose()
            row.SecondaryBox.Dispose()
            row.TertiaryBox.Dispose()
            row.TagBox.Dispose()
            row.RemoveButton.Dispose()
            row.AddButton.Dispose()
            ' Rows after the removed one move up one slot and get new indexes. Example: with three
            ' rows, removing index 0 shifts old rows 1 and 2 to positions 0 and 1.
            rows.RemoveAt(index)
            rowCount -= 1
            For rowIndex As Integer = index To rowCount - 1
                ShiftRow(rows(rowIndex), -1)
            Next
            ResizeBy(-rowHeight)
            ' With one row left, its remove button is disabled, matching the guard above.
            If rowCount = 1 Then rows(0).RemoveButton.EnabledFlag = False
            Invalidate()
        End If
    End Sub

    Private Sub AddButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        _presenter.SetDirty(True)
        Dim index As Integer = CInt(DirectCast(sender, MessageButton).Tag)
        ' Leaving the single-row state re-enables the first row's remove button, because removal
        ' is allowed again.
        If rowCount = 1 Then rows(0).RemoveButton.EnabledFlag = True
        ' The dialog grows before the new row is added, so there is space for it.
        ResizeBy(rowHeight)
        ' The new row goes just below the clicked one.
        AddRow(index + 1)
        Invalidate()
        rows(index + 1).KeyBox.FocusControl()
    End Sub

    ''' <summary>
    ''' Moves one row's controls by a full row height and a single tab step in the given direction.
    ''' direction -1 moves up; any other value moves down.
    ''' </summary>
    Private Sub ShiftRow(ByVal row As TagRow, ByVal direction As Integer)
        Dim offset As Integer
        Dim tabOffset As Integer
        Dim newIndex As Integer
        If direction = -1 Then
            offset = -rowHeight
            tabOffset = -1
            newIndex = row.Index - 1
        Else
            offset = rowHeight
            tabOffset = 1
            newIndex = row.Index + 1
        End If
        row.Index = newIndex
        row.KeyBox.TopEdge += offset
        row.KeyBox.TabIndex += tabOffset
        ' Only the key box and the two buttons get the new index in Tag, because those are the
        ' controls whose handlers look up rows by Tag.
        row.KeyBox.Tag = newIndex
        row.FrameIdBox.TopEdge += offset
        row.FrameIdBox.TabIndex += tabOffset
        row.DisplayBox.TopEdge += offset
        row.DisplayBox.TabIndex += tabOffset
        row.SecondaryBox.TopEdge += offset
        row.SecondaryBox.TabIndex += tabOffset
        row.TertiaryBox.TopEdge += offset
        row.TertiaryBox.TabIndex += tabOffset
        row.TagBox.TopEdge += offset
        row.TagBox.TabIndex += tabOffset
        row.RemoveButton.TopEdge += offset
        row.RemoveButton.Tag = newIndex
        row.AddButton.TopEdge += offset
        row.AddButton.Tag = newIndex
    End Sub

    ''' <summary>
    ''' Grows or shrinks the form and its presenter by delta, and moves the labels, row panel and
    ''' buttons below the rows by the same amount so the layout stays in line.
    ''' </summary>
    Private Sub ResizeBy(ByVal delta As Integer)
        Height += delta
        _presenter.Height += delta
        label1.TopEdge += delta
        label3.TopEdge += delta
        label2.TopEdge += delta
        rowsPanel.TopEdge += delta
        button1.TopEdge += delta
        button2.TopEdge += delta
        button3.TopEdge += delta
    End Sub

    Private Sub TagFieldsButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The fields dialog opens offset from this dialog's top-left corner by scaled amounts.
        Dim dialog As New TagFieldsDialog(New System.Drawing.Point(Left + DisplayScale.ScaleTable(20), Top + DisplayScale.ScaleTable(30)))
        Try
            If dialog.ShowModal(Me) = DialogOutcome.Saved Then
                ' After a save, the four content layouts are passed to irx with True.
                StatusReporter.irx(New ContentLayoutKey(MusicBee.ContentLayout.AlbumCovers), True)
                StatusReporter.irx(New ContentLayoutKey(MusicBee.ContentLayout.AlbumAndTracks), True)
                StatusReporter.irx(New ContentLayoutKey(MusicBee.ContentLayout.ArtworkWall), True)
                StatusReporter.irx(New ContentLayoutKey(MusicBee.ContentLayout.Details), True)
            End If
        Finally
            ' Disposed in Finally, so the dialog is released even if ShowModal throws.
            CType(dialog, System.IDisposable).Dispose()
        End Try
    End Sub

    Private Sub OkButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The dialog closes with OK only when the save routine returns True.
        If __n65d06add8a1d88026296d23c() Then DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    ''' <summary>
    ''' Rebuilds the custom tag records from the rows, updates the 20 custom tag slots, then applies
    ''' the 50 virtual tag names and formulas. It always returns True.
    ''' </summary>
    Protected Overloads Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        IsSaving = True

        ' Records that are present and inactive are the ones earlier saves created from rows. They
        ' are taken out and kept here, keyed case-insensitively, so that later changes to them can
        ' be detected.
        Dim removedTags As New System.Collections.Generic.Dictionary(Of String, ContactRecord)(System.StringComparer.OrdinalIgnoreCase)
        For Each customRecord As ContactRecord In TagReader.MediaCatalog.CustomTags.gku.Values
            If Not customRecord.IsActive Then removedTags.Add(customRecord.Name, customRecord)
        Next
        ' Removal runs in a second loop because a dictionary cannot be changed while its Values
        ' are being enumerated.
        For Each removedKey As String In removedTags.Keys
            TagReader.MediaCatalog.CustomTags.gku.Remove(removedKey)
        Next
        Dim index As Integer
        For Each row As TagRow In rows
            Dim key As String = row.KeyBox.Text.Trim()
            ' Rows with a blank key are skipped, and so are rows whose other five boxes are all
            ' blank after trimming.
            If key.Length > 0 Then
                Dim frameId As String = row.FrameIdBox.Text.Trim()
                ' A non-empty frame id without a COMM/, UFID/ or TXXX/ prefix gets TXXX/ in front.
                ' Example: "MOOD" becomes "TXXX/MOOD", while "COMM/Mood" stays as entered.
                If Not frameId.StartsWith("COMM/", System.StringComparison.OrdinalIgnoreCase) _
                    AndAlso Not frameId.StartsWith("UFID/", System.StringComparison.OrdinalIgnoreCase) _
                    AndAlso frameId.Length > 0 AndAlso Not frameId.StartsWith("TXXX/", System.StringComparison.OrdinalIgnoreCase) Then
                    frameId = "TXXX/" & frameId
                End If
                Dim tagText As String = row.TagBox.Text.Trim()
                Dim displayText As String = row.DisplayBox.Text.Trim()
                Dim tertiaryText As String = row.TertiaryBox.Text.Trim()
                Dim secondaryText As String = row.SecondaryBox.Text.Trim()
                If frameId.Length > 0 OrElse tagText.Length > 0 OrElse displayText.Length > 0 OrElse tertiaryText.Length > 0 OrElse secondaryText.Length > 0 Then
                    Dim record As New ContactRecord(key, frameId, frameId, tagText, displayText, tertiaryText, secondaryText) With {.IsActive = False}
                    ' Assigning by key lets a later row with the same key replace an earlier one
                    ' instead of throwing.
                    TagReader.MediaCatalog.CustomTags.gku(key) = record
                End If
            End If
        Next
        TagReader.MediaCatalog.CustomTags.glu()
        ' For each of slots 0 to 19: a slot whose name no longer has a record is cleared. A slot
        ' whose record was rebuilt with any of five fields changed, compared case-insensitively,
        ' marks RefreshRequired.
        For index = 0 To 19
            If TagReader.MediaCatalog.CustomTags.gkx(index) IsNot Nothing Then
                Dim existing As ContactRecord
                If Not TagReader.MediaCatalog.CustomTags.gku.TryGetValue(TagReader.MediaCatalog.CustomTags.gkx(index), existing) Then
                    RefreshRequired = True
                    TagReader.MediaCatalog.CustomTags.gkx(index) = Nothing
                Else
                    Dim previous As ContactRecord
                    If removedTags.TryGetValue(existing.Name, previous) AndAlso _
                        (String.Compare(existing.Address, previous.Address, System.StringComparison.OrdinalIgnoreCase) <> 0 OrElse _
                        String.Compare(existing.Country, previous.Country, System.StringComparison.OrdinalIgnoreCase) <> 0 OrElse _
                        String.Compare(existing.DisplayName, previous.DisplayName, System.StringComparison.OrdinalIgnoreCase) <> 0 OrElse _
                        String.Compare(existing.Region, previous.Region, System.StringComparison.OrdinalIgnoreCase) <> 0 OrElse _
                        String.Compare(existing.PostalCode, previous.PostalCode, System.StringComparison.OrdinalIgnoreCase) <> 0) Then
                        RefreshRequired = True
                    End If
                End If
            End If
        Next
        If RefreshRequired Then TagReader.MediaCatalog.CustomTags.glt()

        Dim changed As Boolean = False
        Dim template As New NamingTemplate
        Dim referencedTags As New System.Collections.Generic.List(Of TagPair)
        ' Handles entries 0 to 49, so both box arrays must hold at least 50 entries.
        For index = 0 To 49
            If TagSettings.TagWriteSettings.GetVirtualTagId(index) <> virtualTagNameBoxes(index).Text Then
                changed = True
                TagSettings.TagWriteSettings.SetVirtualTagId(index, virtualTagNameBoxes(index).Text)
            End If
            template.Parse(virtualTagFormulaBoxes(index).Text)
            ' Self references are cleared before references are collected, so a formula does not
            ' count its own entry.
            NamingTemplate.ClearSelfReferences(template.Nodes, TagReader.MediaCatalog.TagRegistry.gkk(index))
            ' References from all 50 formulas build up in one list, which is passed to huf once
            ' after the loop.
            NamingTemplate.CollectReferences(template.Nodes, referencedTags)
            Dim newTemplate As NamingTemplate = New NamingTemplate(template.Nodes)
            ' Formulas are compared by their text form, so only a real text change replaces the
            ' stored template.
            If newTemplate.ToString() <> TagReader.MediaCatalog.TagRegistry.gki(index).ToString() Then
                MappingChanged = True
                changed = True
                TagReader.MediaCatalog.TagRegistry.gkj(index, newTemplate)
            End If
            ' Runs for every entry, changed or not.
            TagCache.RenameField(index, TagSettings.TagWriteSettings.GetVirtualTagId(index))
        Next
        AppState.AggregateFunctions.huf(referencedTags)
        ' gie goes up by one when any name or formula changed.
        If changed Then TagReader.MediaCatalog.gie += 1
        _presenter.SetDirty(False)
        Return True
    End Function

    Private Sub CancelButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Holds the eight controls of one row. Index is changed by ShiftRow, and the controls stay
    ''' fixed until the row is removed.
    ''' </summary>
    Private NotInheritable Class TagRow
        Public Index As Integer
        Public ReadOnly KeyBox As TextBoxControl
        Public ReadOnly FrameIdBox As TextBoxControl
        Public ReadOnly DisplayBox As TextBoxControl
        Public ReadOnly SecondaryBox As TextBoxControl
        Public ReadOnly TertiaryBox As TextBoxControl
        Public ReadOnly TagBox As TextBoxControl
        Public ReadOnly RemoveButton As MessageButton
        Public ReadOnly AddButton As MessageButton
        Public Sub New(ByVal rowIndex As Integer, ByVal keyTextBox As TextBoxControl, ByVal frameIdTextBox As TextBoxControl, ByVal displayTextBox As TextBoxControl, ByVal secondaryTextBox As TextBoxControl, ByVal tertiaryTextBox As TextBoxControl, ByVal tagTextBox As TextBoxControl, ByVal removeRowButton As MessageButton, ByVal addRowButton As MessageButton)
            Index = rowIndex
            KeyBox = keyTextBox
            FrameIdBox = frameIdTextBox
            DisplayBox = displayTextBox
            SecondaryBox = secondaryTextBox
            TertiaryBox = tertiaryTextBox
            TagBox = tagTextBox
            RemoveButton = removeRowButton
            AddButton = addRowButton
        End Sub
    End Class
End Class

Friend Structure WindowSizeRecord
    Public Id As Integer
    Public Status As ArtworkFormat
    Public Priority As Integer
    Public Timestamp As System.DateTime
    ''' <summary>
    ''' Width in the high 16 bits, height in the low 16 bits.
    ''' </summary>
    Public PackedSize As UInteger
    Public Function IsActive() As Boolean
        ' A record counts as active when its status is anything but None.
        Return Status <> ArtworkFormat.None
    End Function

    Public Function GetSize() As System.Drawing.Size
        ' Example: 800 x 600 packs to 52429400; shifting right 16 gives 800, and masking with
        ' &HFFFF gives 600.
        Return New System.Drawing.Size(CInt(PackedSize >> 16), CInt(PackedSize And &HFFFFUI))
    End Function

    Public Sub SetSize(ByVal value As System.Drawing.Size)
        ' Each dimension is cut to 16 bits before packing, so larger values lose their high bits.
        PackedSize = CUInt(((value.Width And &HFFFF) << 16) Or (value.Height And &HFFFF))
    End Sub
End Structure

Friend NotInheritable Class UnlockDialog
    Inherits FormBase
    ''' <summary>
    ''' Chooses between setting a lock (False) and entering a password to unlock (True); OnShown and
    ''' ConfirmButtonClick both branch on it.
    ''' </summary>
    Public IsUnlockMode As Boolean
    Private ReadOnly contentPanel As ScrollHost
    Private ReadOnly passwordBox As TextBoxControl
    Private ReadOnly lockOnRestartCheckBox As CheckBoxControl2
    Private ReadOnly usePasswordCheckBox As CheckBoxControl2
    Private ReadOnly fullScreenCheckBox As CheckBoxControl2
    Private ReadOnly passwordLabel As TextLabel
    Private ReadOnly dismissButton As MessageButton
    Private ReadOnly confirmButton As MessageButton
    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        If Not IsUnlockMode Then
            fullScreenCheckBox.FocusControl()
        Else
            ' In unlock mode the lock options are disabled, and only the password box is enabled,
            ' cleared and placed beside its label.
            lockOnRestartCheckBox.SetEnabled(False)
            usePasswordCheckBox.SetEnabled(False)
            passwordLabel.SetEnabled(True)
            passwordBox.Position = New System.Drawing.Point(passwordLabel.RightEdge + DisplayScale.ScaleTable(16), passwordLabel.TopEdge - DisplayScale.ScaleTable(2))
            passwordBox.EnabledFlag = True
            passwordBox.aokh = bph.Password
            passwordBox.Text = ""
            passwordBox.FocusControl()
            fullScreenCheckBox.SetEnabled(False)
            confirmButton.Text = Localiser.GetText("Lock.btn.Unlock", "Unlock")
        End If
    End Sub

    Private Sub LockOnRestartCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Turning lock-on-restart on disables and unchecks the password option. Turning it off
        ' makes the option available again.
        If Not lockOnRestartCheckBox.Checked Then
            usePasswordCheckBox.EnabledFlag = True
        Else
            usePasswordCheckBox.EnabledFlag = False
            usePasswordCheckBox.Checked = False
        End If
    End Sub

    Private Sub UsePasswordCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The password box is editable only while the password option is checked.
        passwordBox.EnabledFlag = usePasswordCheckBox.Checked
    End Sub

    Private Sub ConfirmButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If IsUnlockMode Then
            ' The entered text is compared with the stored password ignoring case. A match clears
            ' LockOnRestart and closes the dialog with OK.
            If String.Compare(passwordBox.Text, AppSettings2.LockSettings.LockPassword, System.StringComparison.OrdinalIgnoreCase) = 0 Then
                AppSettings2.LockSettings.LockOnRestart = False
                DialogResult = System.Windows.Forms.DialogResult.OK
                Close()
            Else
                MessageDialog.ShowError(Localiser.GetText("Lock.msg.Pinc-pri", "Password is not correct - please re-enter it"))
                ' On a mismatch the dialog stays open and focus returns to the password box for
                ' another try.
                passwordBox.FocusControl()
            End If
        Else
            AppSettings2.LockSettings.LockOnRestart = lockOnRestartCheckBox.Checked
            If Not usePasswordCheckBox.Checked Then
                ' With the password option off, any stored password is replaced by an empty
                ' string.
                AppSettings2.LockSettings.LockPassword = ""
            Else
                AppSettings2.LockSettings.LockPassword = passwordBox.Text
            End If
            If fullScreenCheckBox.Checked Then
                ' The full-screen box picks FullScreen; otherwise FileAndCommands is stored.
                AppSettings2.LockSettings.LockMode = DisplayMode.FullScreen
            Else
                AppSettings2.LockSettings.LockMode = DisplayMode.FileAndCommands
            End If
            DialogResult = System.Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub DismissButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
End Class

Friend NotInheritable Class TreeItem
    Public Text As String
    Public Image As System.Drawing.Bitmap
    Public Value As Object
    Public IsVisible As Boolean
    Public Description As String
    ''' <summary>
    ''' None of the constructors set Children, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Children As List(Of TreeItem)
    Public Sub New()
    End Sub
    Public Sub New(ByVal itemText As String)
        Text = itemText
    End Sub
    Public Sub New(ByVal itemText As String, ByVal itemValue As Object, ByVal itemImage As System.Drawing.Bitmap)
        Text = itemText
        Image = itemImage
        Value = itemValue
    End Sub
End Class
