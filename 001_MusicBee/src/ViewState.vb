''' <summary>
''' Holds one view's settings as public fields: its mode, title, filters, flags, an options object
''' and four content slots, with small predicates that read them and a Clone helper.
''' </summary>
Friend NotInheritable Class ViewState
    Public ViewMode As ViewMode3
    Public Title As String
    Public Category As ControlClassId
    Public Source As ArtworkSize
    Public IsPinned As Boolean
    Public IsLocked As Boolean
    Public LeftFilter As ThumbnailMode
    Public RightFilter As ThumbnailMode
    Public IsHidden As Boolean
    Public Options As FontSettings
    Public PrimaryContent As ControlClassId
    Public SecondaryContent As ControlClassId
    Public TertiaryContent As ControlClassId
    Public QuaternaryContent As ControlClassId
    Public IsExpanded As Boolean

    Public Sub New()
        ' Created here so a new instance never starts with Options set to Nothing; Clone then
        ' shares this one object.
        Options = New FontSettings()
    End Sub

    Public Function IsPlaylistView() As Boolean
        ' Two modes count as a playlist view.
        Return ViewMode = ViewMode3.Playlist OrElse ViewMode = ViewMode3.TheatreMode
    End Function

    Public Function HasLyricsContent() As Boolean
        ' Checks only the primary and tertiary slots, whereas HasBiographyContent also checks the
        ' secondary slot.
        Return PrimaryContent = ControlClassId.Lyrics OrElse TertiaryContent = ControlClassId.Lyrics
    End Function

    Public Function HasBiographyContent() As Boolean
        Return PrimaryContent = ControlClassId.ArtistBiography OrElse SecondaryContent = ControlClassId.ArtistBiography OrElse TertiaryContent = ControlClassId.ArtistBiography
    End Function

    Public Function Clone() As ViewState
        ' Shallow copy: the clone shares the same Options object, so changing its fields affects
        ' both.
        Return DirectCast(MemberwiseClone(), ViewState)
    End Function
End Class
