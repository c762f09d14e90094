Friend NotInheritable Class ViewState
    Public ViewMode As ViewMode3
    Public Title As String
    Public Category As PanelKind
    Public Source As ArtworkSize
    Public IsPinned As Boolean
    Public IsLocked As Boolean
    Public LeftFilter As ThumbnailMode
    Public RightFilter As ThumbnailMode
    Public IsHidden As Boolean
    Public Options As FontSettings
    Public PrimaryContent As PanelKind
    Public SecondaryContent As PanelKind
    Public TertiaryContent As PanelKind
    Public QuaternaryContent As PanelKind
    Public IsExpanded As Boolean

    Public Sub New()
        Options = New FontSettings()
    End Sub

    Public Function IsPlaylistView() As Boolean
        Return ViewMode = ViewMode3.Playlist OrElse ViewMode = ViewMode3.TheatreMode
    End Function

    Public Function HasLyricsContent() As Boolean
        Return PrimaryContent = PanelKind.Lyrics OrElse TertiaryContent = PanelKind.Lyrics
    End Function

    Public Function HasBiographyContent() As Boolean
        Return PrimaryContent = PanelKind.ArtistBiography OrElse SecondaryContent = PanelKind.ArtistBiography OrElse TertiaryContent = PanelKind.ArtistBiography
    End Function

    Public Function Clone() As ViewState
        ' Shallow copy: the clone shares the same Options object, so changing its fields affects
        ' both.
        Return DirectCast(MemberwiseClone(), ViewState)
    End Function
End Class
