' Holds plain, mutable settings state for the now-playing panel: the feature shown, the control
' placed in each panel slot, and the track details layout. Each NowPlayingPanelLayout creates its
' own TrackDetailOptions when it is constructed. TrackDetailOptions keeps parallel per-line arrays
' and optional font overrides that fall back to Fonts members when unset.
Imports MusicBee.Media

Namespace Settings

Friend Class NowPlayingPanelLayout
    Public Feature As NowPlayingFeatureType
    Public TheatreMode As String
    Public AlbumCoverSize As PictureSize
    Public ShowVisualiser As Boolean
    Public ListType As MediaListType
    Public PlaylistFeatureListType As MediaListType
    Public ShowTrackDetails As Boolean
    Public TrackDetails As New TrackDetailOptions
    Public LeftMainPanelElement As ControlClassId
    Public MainPanelElement As ControlClassId
    Public RightMainPanelElement As ControlClassId
    Public RightSidebarElement As ControlClassId
    Public OverlayControlsOnPicture As Boolean
    ''' <summary>
    ''' True only for the Playlist and TheatreMode features and false for every other feature.
    ''' </summary>
    Public ReadOnly Property FeatureHasRightSidebar As Boolean
        Get
            Return Me.Feature = NowPlayingFeatureType.Playlist OrElse Me.Feature = NowPlayingFeatureType.TheatreMode
        End Get
    End Property
End Class

Friend Class TrackDetailOptions
    ''' <summary>
    ''' Prompt(6) has seven elements, indices 0 to 6. Line, LineFont and LineSpan use the same
    ''' bound, so one index reaches all four arrays; Contrast(9) has ten.
    ''' </summary>
    Public Prompt(6) As String
    ''' <summary>
    ''' Jagged: each of the seven entries is its own NamingRule array and stays Nothing until
    ''' assigned.
    ''' </summary>
    Public Line(6)() As NamingRule
    Public ExtraLinePadding As Boolean
    Public SplitMultiValueTags As Boolean
    Public LineFont(6) As Font
    Public Contrast(9) As Integer
    Public LineSpan(6) As Integer
    Public ShowTrackRating As Boolean
    Public ShowLastFmLove As Boolean
    Public ShowTrackUrl As Boolean
    Public ShowFileProperties As Boolean
    Public DefaultFont, BoldFont, UnderlineFont, SmallFont, SmallUnderlineFont As Font

    ''' <summary>
    ''' Returns the stored override when set, otherwise Fonts.Default. The other Effective
    ''' properties follow the same pattern, so setting a field back to Nothing restores its default.
    ''' </summary>
    Public ReadOnly Property EffectiveDefaultFont As Font
        Get
            Return If(Me.DefaultFont Is Nothing, Fonts.Default, Me.DefaultFont)
        End Get
    End Property
    Public ReadOnly Property EffectiveBoldFont As Font
        Get
            Return If(Me.BoldFont Is Nothing, Fonts.Bold, Me.BoldFont)
        End Get
    End Property
    Public ReadOnly Property EffectiveUnderlineFont As Font
        Get
            Return If(Me.UnderlineFont Is Nothing, Fonts.Underline, Me.UnderlineFont)
        End Get
    End Property
    Public ReadOnly Property EffectiveSmallFont As Font
        Get
            Return If(Me.SmallFont Is Nothing, Fonts.Small, Me.SmallFont)
        End Get
    End Property
    Public ReadOnly Property EffectiveSmallUnderlineFont As Font
        Get
            Return If(Me.SmallUnderlineFont Is Nothing, Fonts.SmallUnderline, Me.SmallUnderlineFont)
        End Get
    End Property
End Class

End Namespace
