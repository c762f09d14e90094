' Edits an optional font override and an indent value held in a RowStyle. The constructor applies
' translations and theme colours, adds the control built by GroupingTags.efn beside the title, and
' wires the font-change and checkbox callbacks. ApplySettings ticks the checkbox only when a font
' is set. SaveSettings stores a clone of the font while the box is ticked and Nothing otherwise,
' converts the indent back, and clears the dirty flag. Execute saves into the track detail
' settings. Unticking sets the title's EnabledFlag off and drops its font.
Partial NotInheritable Class FontSettingsPanel

    Private ReadOnly clhTextView As ComboBoxControl

    Public Sub New()
        InitializeComponent()

        Localiser.ApplyTranslations("PLE", Me.Controls)
        Me.lblProviderExample._themeSet.hac = BarImageRenderer.SkinColors.xtr.xue
        Me.clhTextView = GroupingTags.efn(New Point(272, Me.title.TopEdge), 3, False)
        Me.title._themeSet = BarImageRenderer.SkinColors.xtr.xuk
        Me.title.Configure(New MethodInvoker(AddressOf OnFontChanged), Fonts.BoldFont, True)
        Me.Controls.Add(Me.clhTextView)
        Me.itOnlyTheseFields.AddCheckedChanged(AddressOf itOnlyTheseFields_OnChanged)

        ResizeAndTheme()
        HookChangeHandlers()
    End Sub

    Public Sub ApplySettings(ByVal Options As RowStyle)
        Me.title.Font = Options.Font
        Me.itOnlyTheseFields.Checked = Not Options.Font Is Nothing

        Me.lblProviderExample.Font = Fonts.ItalicFont

        GroupingTags.SetRatingFromPercent(Me.clhTextView, Options.Indent)
    End Sub

    Public Overrides Sub Execute()
        SaveSettings(SettingsHub.ContentLayoutSettings.TrackDetailSettings)
    End Sub

    Public Sub SaveSettings(ByVal Options As RowStyle)
        Options.Font = If(Me.itOnlyTheseFields.Checked AndAlso Me.title.Font IsNot Nothing, DirectCast(Me.title.Font.Clone(), Font), Nothing)

        Options.Indent = GroupingTags.GetPercentFromRating(Me.clhTextView)

        SetDirty(False)
    End Sub

    Private Sub OnFontChanged()
        SetDirty(True)
    End Sub

    Private Sub itOnlyTheseFields_OnChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        DirectCast(Me.title, AttachedButton).EnabledFlag = Me.itOnlyTheseFields.Checked
        If Not Me.itOnlyTheseFields.Checked Then
            Me.title.Font = Nothing
        End If
    End Sub

End Class
