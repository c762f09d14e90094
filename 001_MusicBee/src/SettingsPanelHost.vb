' Settings page for thumbnail display in the now-playing sidebar. The host passes change tracking,
' loading and saving to a nested ThumbnailContainer control. That control maps a layout combo, six
' field combos, six font pickers and six rating controls onto NowPlayingSidebarSettings. In the
' arrays, indices 0 to 2 are left-hand lines and 3 to 5 are the matching right-hand lines.
' LoadSettings fills the controls and then hooks change handlers, and SaveChanges writes every
' control back.
Imports MusicBee.Media

Partial Friend NotInheritable Class SettingsPanelHost

    Public Sub New()
        InitializeComponent()
        Localiser.ApplyTranslations("PLE", Me.Controls)
        ResizeAndTheme()
        ' The container's size is scaled only after translation and theming have run on the host's
        ' controls.
        Me.playingTracksThumbContainer.Size = DisplayScale.ScaleExtent(Me.playingTracksThumbContainer.Size)
    End Sub

#Region " Code "
    Public Overrides Function HasChanges() As Boolean
        Return Me.playingTracksThumbContainer.HasChanges()
    End Function

    Public Overrides Sub SetDirty(ByVal value As Boolean)
        Me.playingTracksThumbContainer.SetDirty(value)
    End Sub

    Public Sub LoadSettings()
        Me.playingTracksThumbContainer.LoadSettings()
    End Sub

    ''' <summary>
    ''' Execute saves through SaveSettings, which writes the container's current control values into
    ''' the settings.
    ''' </summary>
    Public Overrides Sub Execute()
        Me.SaveSettings()
    End Sub

    Public Sub SaveSettings()
        Me.playingTracksThumbContainer.SaveChanges()
    End Sub

#End Region

#Region " ThumbnailContainer "

    ''' <summary>
    ''' Holds the editing controls. Arrays indexed c and 3 + c form one display line, with c on the
    ''' left and 3 + c on the right.
    ''' </summary>
    Private NotInheritable Class ThumbnailContainer : Inherits ThemedUserControl

#Region " UI Handlers  "

        Private ReadOnly DefLayout As ComboBoxControl
        Private ReadOnly TopLineBtp As TextLabel
        Private ReadOnly BottomLineBtp As TextLabel
        Private ReadOnly ShowArtistCheckBox As CheckBoxControl2
        Private ReadOnly LayoutBtp As TextLabel
        Private ReadOnly TopLineLalabel As ComboBoxControl()
        Private ReadOnly TopLineBarx As FontPicker()
        Private ReadOnly TopLineLaewHost As ComboBoxControl()


        Public Sub LoadSettings()

            ' Size maps to combo index as Large 1, None 2 and anything else 0. SaveChanges
            ' reverses this, so an index of 0 is always saved as Medium.
            Select Case SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize
                Case ArtworkSize.Large
                    Me.DefLayout.SelectedIndex = 1
                Case ArtworkSize.None
                    Me.DefLayout.SelectedIndex = 2
                Case Else
                    Me.DefLayout.SelectedIndex = 0
            End Select

            For c As Integer = 0 To 2
                GroupingTags.FillTagOptions(TopLineLalabel(c), SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFields(c), True, Nothing, Nothing, Nothing)
                ' Right-hand combos also get a TagCode list of FileDuration, Highlight,
                ' RatingLoveBan and Rating as an extra argument, which left-hand combos do not.
                GroupingTags.FillTagOptions(TopLineLalabel(3 + c), SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFieldsRight(c), True, New TagCode() {TagCode.FileDuration, TagCode.Highlight, TagCode.RatingLoveBan, TagCode.Rating}, Nothing, Nothing)
                TopLineBarx(c).Font = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFonts(c)
                TopLineBarx(3 + c).Font = SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFontsRight(c)
                GroupingTags.SetRatingFromPercent(TopLineLaewHost(c), SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbContrasts(c))
                GroupingTags.SetRatingFromPercent(TopLineLaewHost(3 + c), SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbContrastsRight(c))
            Next c
            ' SaveChanges stores either cloned fonts in every slot or Nothing in every slot, so
            ' checking the first left font is enough to restore the checkbox.
            ShowArtistCheckBox.Checked = (SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFonts(0) IsNot Nothing)
            ' Change handlers are hooked only after every control holds its loaded value.
            HookChangeHandlers()

        End Sub

        ''' <summary>
        ''' Clears the dirty flag first, then writes every control back into
        ''' NowPlayingSidebarSettings. It always returns False.
        ''' </summary>
        Public Overrides Function SaveChanges() As Boolean
            Me.SetDirty(False)
            Select Case Me.DefLayout.SelectedIndex
                Case 1
                    SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize = ArtworkSize.Large
                Case 2
                    SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize = ArtworkSize.None
                Case Else
                    SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbSize = ArtworkSize.Medium
            End Select

            For c As Integer = 0 To 2
                ' Fonts are stored as clones, giving the settings their own Font objects separate
                ' from the pickers. When the box is unchecked, all six font slots are set to
                ' Nothing.
                If ShowArtistCheckBox.Checked Then
                    SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFonts(c) = DirectCast(TopLineBarx(c).Font.Clone(), Font)
                    SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFontsRight(c) = DirectCast(TopLineBarx(3 + c).Font.Clone(), Font)
                Else
                    SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFonts(c) = Nothing
                    SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFontsRight(c) = Nothing
                End If
                ' SelectedItem is cast to ColumnDefinition, and its Code becomes the stored field
                ' for that line.
                SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFields(c) = CType(TopLineLalabel(c).SelectedItem, ColumnDefinition).Code
                SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbFieldsRight(c) = CType(TopLineLalabel(3 + c).SelectedItem, ColumnDefinition).Code
                ' Contrasts are converted from the rating controls back to percentages, the
                ' reverse of SetRatingFromPercent in LoadSettings.
                SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbContrasts(c) = GroupingTags.GetPercentFromRating(TopLineLaewHost(c))
                SettingsHub.NowPlayingFormSettings.NowPlayingSidebarSettings.ThumbContrastsRight(c) = GroupingTags.GetPercentFromRating(TopLineLaewHost(3 + c))
            Next c

            Return False
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            ' Paints only a flat fill in the theme's background colour.
            e.Graphics.Clear(BarImageRenderer.Shell.Theme.RenderHelper.BackColor)
        End Sub

        Private Sub ShowFonts_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Covers all six pickers, left and right. Unchecking disables each one and clears its
            ' font, while checking only re-enables them.
            For c As Integer = 0 To 5
                CType(TopLineBarx(c), AttachedButton).EnabledFlag = Me.ShowArtistCheckBox.Checked
                If Not Me.ShowArtistCheckBox.Checked Then
                    TopLineBarx(c).Font = Nothing
                End If
            Next c
        End Sub
#End Region

    End Class
#End Region

End Class
