''' <summary>Track data members</summary>
Friend NotInheritable Class TrackEntry2

    ''' <summary>
    ''' Text fields start as empty strings; ReleaseDate and the numbers keep their type defaults.
    ''' </summary>
    Public Title As String = ""
    Public Artist As String = ""
    Public Composer As String = ""
    Public Genre As String = ""
    Public Album As String = ""
    Public ReleaseDate As Date
    Public Subtitle As String = ""
    Public Comment As String = ""
    Public Notes As String = ""
    Public Lyrics As String = ""
    Public TrackNumber As Int32
    Public DiscNumber As Int32
    ''' <summary>
    ''' The reference is read-only, but entries can still be added to or removed from the list.
    ''' </summary>
    Public ReadOnly Entries As New List(Of TrackEntry)

    ''' <summary>Constructor</summary>
    Public Sub New()
    End Sub

    ''' <summary>Constructor</summary>
    ''' <param name="artistName">Artist of the track</param>
    ''' <param name="trackTitle">Title of the track</param>
    Public Sub New(ByVal artistName As String, ByVal trackTitle As String)
        ' TrimEnd removes only trailing whitespace; a Nothing argument throws a
        ' NullReferenceException.
        Artist = artistName.TrimEnd
        Title = trackTitle.TrimEnd
    End Sub


    ''' <summary>Returns the number of flagged entries</summary>
    Public Function CountMarked() As Int32
        ' Counts entries whose IsFlagged is true; an empty list gives 0.
        Dim retVal As Int32 = 0
        For Each _entry As TrackEntry In Entries
            If _entry.IsFlagged Then
                retVal += 1
            End If
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' With Artist "A", Title "T", Album "X" and Subtitle "S" the result is "A - T/ X (S)". Without
    ''' an album, or without a title, it is just the prefix plus the title, e.g. "A - T". An empty
    ''' artist drops the " - " prefix, and the subtitle shows only together with the album.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String
        Dim prefix As String

        If String.IsNullOrEmpty(Me.Artist) Then
            prefix = ""
        Else
            prefix = Me.Artist + " - "
        End If

        If String.IsNullOrEmpty(Me.Title) OrElse String.IsNullOrEmpty(Me.Album) Then
            result = prefix + Me.Title
        Else
            result = prefix + Me.Title + "/ " + Album +
                                            (If(String.IsNullOrEmpty(Subtitle),
                                            "",
                                            " (" + Subtitle + ")"))
        End If

        Return result
    End Function

End Class
