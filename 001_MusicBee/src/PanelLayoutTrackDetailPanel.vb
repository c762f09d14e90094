' Edits the track-detail header settings: a font override checkbox, a header font selector and a
' contrast box. InitialisePanelSettings copies a TrackDetailLayoutOptions into the controls, and
' SavePanelSettings writes them back and clears IsDirty. UpdateConfiguration routes the save to
' Settings.LayoutConfiguration.TrackDetailLayout. The isLoadCompleted flag, shared with the
' checkbox handler, keeps loading from counting as a user edit.
Imports MusicBee.Media

Partial Friend NotInheritable Class PanelLayoutTrackDetailPanel
    Inherits Controls.SettingsPanel

#Region "Fields (Private)"
    ''' <summary>
    ''' Stays False while InitialisePanelSettings fills the controls, so the CheckedChanged it
    ''' triggers does not set IsDirty.
    ''' </summary>
    Private isLoadCompleted As Boolean

    Private trackDetailHeaderContrast As Controls.ComboBox

#End Region

#Region "Construction and Destruction"

    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        Localisation.SetTranslatedValues("PLE", Me.Controls)

        Me.trackDetailHeader.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight
        Me.trackDetailInfoLabel.Colors.Default = Settings.CurrentTheme.Colors.Controls.MessageHighlight

        ' Built in code rather than by the designer, so it is added to Controls separately below.
        Me.trackDetailHeaderContrast = FieldHelper.PopulateContrastBox(New Point(272, 47), 2, False)

        Me.trackDetailHeaderFont.Colors = Settings.CurrentTheme.Colors.Controls.InputControl
        Me.trackDetailHeaderFont.Configure(AddressOf controlFont_Selected, Fonts.Bold, True)
        Me.Controls.Add(Me.trackDetailHeaderContrast)

        'event handlers
        AddHandler Me.trackDetailFontOverride.CheckedChanged, AddressOf Me.trackDetailFontOverride_CheckedChanged

        Me.ScaleToFont()

    End Sub

#End Region

#Region "Methods (Public)"
    Public Sub InitialisePanelSettings(ByVal config As Settings.TrackDetailLayoutOptions)
        Me.isLoadCompleted = False
        Me.trackDetailHeaderFont.Font = config.HeaderFont
        ' A null HeaderFont means no override. Setting Checked runs the handler, which enables or
        ' disables the font selector and, when unchecked, clears its font.
        Me.trackDetailFontOverride.Checked = (config.HeaderFont IsNot Nothing)

        Me.trackDetailInfoLabel.Font = Fonts.Italic

        FieldHelper.SetContrastBox(Me.trackDetailHeaderContrast, config.HeaderContrast)

        Me.isLoadCompleted = True
    End Sub

    Public Overrides Sub UpdateConfiguration()
        Me.SavePanelSettings(Settings.LayoutConfiguration.TrackDetailLayout)

    End Sub

    Public Sub SavePanelSettings(ByVal config As Settings.TrackDetailLayoutOptions)
        ' An unchecked override stores Nothing. Otherwise the config receives a clone rather than
        ' the control's own Font instance.
        config.HeaderFont = If(Not Me.trackDetailFontOverride.Checked, Nothing, CType(Me.trackDetailHeaderFont.Font.Clone(), Font))
        config.HeaderContrast = FieldHelper.GetContrastValue(Me.trackDetailHeaderContrast)

        Me.IsDirty = False
    End Sub
#End Region

#Region "Events Handlers"
    Private Sub controlFont_Selected()
        Me.IsDirty = True

    End Sub

    Private Sub trackDetailFontOverride_CheckedChanged(sender As Object, e As EventArgs)
        If Me.isLoadCompleted Then Me.IsDirty = True
        Me.trackDetailHeaderFont.Enabled = Me.trackDetailFontOverride.Checked
        ' With the override off, the selector holds no font, so a stale choice is not shown or
        ' saved later.
        If Not Me.trackDetailFontOverride.Checked Then Me.trackDetailHeaderFont.Font = Nothing
    End Sub

#End Region

End Class
