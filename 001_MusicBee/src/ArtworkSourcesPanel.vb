''' <summary>
''' Edits how a track-info panel shows artwork and links, and writes the choices back to that
''' panel's settings. Fifteen link checkboxes are laid out in two columns: Wikipedia at index 0 and
''' fourteen custom links after it. A custom link with an empty name or URL is disabled and skipped
''' in the layout. SaveSettings copies the control states into PanelSettings, calls the host
''' dialog's OnClosed, clears the dirty flag and refreshes the matching panel. Initialise must run
''' once the panel's Parent is a SettingsDialog, because it casts Parent to find the dialog that
''' Save and Cancel are wired to.
''' </summary>
Friend NotInheritable Class ArtworkSourcesPanel

    Private HostDialog As SettingsDialog
    Private ReadOnly PanelSettings As SettingsHub.TrackInfoPanelSettings
    Private ReadOnly ShowArtistOptions As Boolean
    Private ReadOnly RowPanel As SettingsRowPanel
    Private ReadOnly LinkCheckBoxes() As CheckBoxControl2

    Public Overrides Sub Initialise()
        RowPanel.Initialise()
        ' The cast takes the dialog from Parent, so a panel not hosted in a SettingsDialog fails
        ' here rather than later in SaveSettings.
        HostDialog = CType(Me.Parent, SettingsDialog)
        HostDialog.AcceptButton = SaveButton
        HostDialog.CancelButton = CancelActionButton
    End Sub

    Public Overrides Function HasChanges() As Boolean
        Return MyBase.HasChanges() OrElse RowPanel.HasChanges()
    End Function

    Public Overrides Sub SetDirty(value As Boolean)
        MyBase.SetDirty(value)
    End Sub

    ''' <summary>
    ''' Index 0 is the Wikipedia box, and index n maps to custom link n-1, so index 3 shows custom
    ''' link 2. Returning False tells LayoutLinkCheckBoxes not to advance past the box; the box is
    ''' also unchecked, so SaveSettings stores that link as disabled.
    ''' </summary>
    Private Function ConfigureLinkCheckBox(box As CheckBoxControl2, index As Integer) As Boolean
        Select Case index
            Case 0
                box.Text = "Wikipedia"
                box.Checked = PanelSettings.ShowWikipediaLink
            Case Else
                Dim linkIndex As Integer = index - 1
                If String.IsNullOrEmpty(AppSettings2.NetworkSettings.CustomLinkNames(linkIndex)) OrElse String.IsNullOrEmpty(AppSettings2.NetworkSettings.CustomLinks(linkIndex)) Then
                    box.SetEnabled(False)
                    box.Checked = False
                    Return False
                End If
                box.Text = AppSettings2.NetworkSettings.CustomLinkNames(linkIndex)
                box.SetEnabled(True)
                box.Checked = PanelSettings.CustomLinksEnabled(linkIndex)
        End Select
        Return True
    End Function

    Public Overrides Function SaveSettings() As Boolean
        ' Combo positions 0 to 4 map to the five relations below; any other position leaves the
        ' stored relation unchanged.
        Select Case LinkLayoutComboBox.SelectionIndex
            Case 0
                PanelSettings.LinkTextImageRelation = TextImageRelation.Overlay
            Case 1
                PanelSettings.LinkTextImageRelation = TextImageRelation.ImageAboveText
            Case 2
                PanelSettings.LinkTextImageRelation = TextImageRelation.ImageBeforeText
            Case 3
                PanelSettings.LinkTextImageRelation = TextImageRelation.TextBeforeImage
            Case 4
                PanelSettings.LinkTextImageRelation = TextImageRelation.TextAboveImage
        End Select
        ' An ArtworkSize of 0 stands for automatic sizing. When the text does not parse as an
        ' integer, the size becomes DisplayScale.ScaleTable(70) instead.
        If AutoSizeOption.IsSelected Then
            PanelSettings.ArtworkSize = 0
        ElseIf Not Integer.TryParse(ArtworkSizeTextBox.Text, PanelSettings.ArtworkSize) Then
            PanelSettings.ArtworkSize = DisplayScale.ScaleTable(70)
        End If
        PanelSettings.ShowLinkIcons = ShowLinkIconsCheckBox.Checked
        PanelSettings.CompactLinks = CompactLinksOption.IsSelected
        If ShowArtistOptions Then
            TagSettings.ArtworkSettings.RotateArtistPictures = RotateArtistPicturesCheckBox.Checked
            TagSettings.ArtworkSettings.ArtistGoogleSearch = ArtistGoogleSearchCheckBox.Checked
        End If
        RowPanel.SaveSettings()
        PanelSettings.ShowWikipediaLink = LinkCheckBoxes(0).Checked
        ' Boxes 1 to 14 feed CustomLinksEnabled 0 to 13, the same one-place shift that
        ' ConfigureLinkCheckBox uses.
        For index As Integer = 0 To 13
            PanelSettings.CustomLinksEnabled(index) = LinkCheckBoxes(1 + index).Checked
        Next
        SettingsHub.CompactPlayerSettings.TracksInfoHeight = -1
        HostDialog.OnClosed()
        SetDirty(False)
        ' The panel kind is picked by reference identity: only the primary settings object
        ' refreshes the primary panel, and any other object refreshes the secondary one.
        StatusReporter.RefreshPanel(If(PanelSettings Is SettingsHub.PrimaryTrackInfoPanel, PanelKind.PrimaryTrackInfo, PanelKind.SecondaryTrackInfo))
        Return True
    End Function

    Private Sub EditLinksClicked(sender As Object, e As EventArgs)
        Using editor As New TagEditorForm(Program.DefaultLocation, 10, -1)
            ' When the editor saves, the checkboxes are laid out again, so renamed or cleared
            ' custom links show up at once.
            editor.AddSaved(New EventHandler(AddressOf LayoutLinkCheckBoxes))
            editor.ShowDialog(Me)
        End Using
    End Sub

    Private Sub LayoutLinkCheckBoxes(sender As Object, e As EventArgs)
        ' Layout starts just below and slightly right of LinksLabel. The second column restarts at
        ' this same Y.
        Dim nextPosition As New Point(LinksLabel.LeftEdge + DisplayScale.ScaleTable(10), LinksLabel.BottomEdge + DisplayScale.ScaleTable(5))
        Dim shownCount As Integer = 0
        For index As Integer = 0 To 14
            LinkCheckBoxes(index).Position = nextPosition
            If ConfigureLinkCheckBox(LinkCheckBoxes(index), index) Then
                ' shownCount is 7 when the eighth shown box has just been placed, so the first
                ' column holds eight boxes and the ninth starts the second column,
                ' DisplayScale.ScaleHorizontal(165) further right. A hidden box is still moved to
                ' the current position, but the next shown box takes that same spot.
                If shownCount = 7 Then
                    nextPosition.X = nextPosition.X + DisplayScale.ScaleHorizontal(165)
                    nextPosition.Y = LinksLabel.BottomEdge + DisplayScale.ScaleTable(5)
                Else
                    nextPosition.Y = nextPosition.Y + (DisplayScale.LineHeight + DisplayScale.ScaleTable(3))
                End If
                shownCount += 1
            End If
        Next
    End Sub

    Private Sub ApplyClicked(sender As Object, e As EventArgs)
        SaveSettings()
    End Sub

    ''' <summary>
    ''' SaveSettings always returns True here, so OK is raised unconditionally; Apply saves without
    ''' a result, and Cancel raises a result without saving.
    ''' </summary>
    Private Sub SaveClicked(sender As Object, e As EventArgs)
        SaveSettings()
        RaiseDialogResult(DialogResult.OK)
    End Sub

    Private Sub CancelClicked(sender As Object, e As EventArgs)
        RaiseDialogResult(DialogResult.Cancel)
    End Sub

End Class
